-- Tables of the sets payments, deposit, expenses, sale_goal and CodigosDeAutorizacion (Servicios/
-- PagoServicio, BancoServio, GastoServicio, ObjetivoDeVentaServicio, SeguridadServicio). Oracle DDL,
-- also taken by the MariaDB stand-in in its ORACLE mode.

create sequence s_payment start with 1;
create table t_payment (
  doc_entry number(18) primary key,
  route_id varchar2(20),
  system_company_id varchar2(20),
  address varchar2(254),
  apply_vat varchar2(1),
  bank_acct varchar2(50),
  data_source varchar2(1),
  slp_code varchar2(20),
  tax_code varchar2(20),
  vat_sum number(19,6),
  vat_sum_fc number(19,6),
  vat_prcnt number(19,6),
  dcount number(19,6),
  dcnt_sum number(19,6),
  dcnt_sum_fc number(19,6),
  card_code varchar2(30),
  card_name varchar2(200),
  cash_acct varchar2(50),
  cash_sum number(19,6),
  cash_sum_fc number(19,6),
  check_acct varchar2(50),
  check_sum number(19,6),
  check_sum_fc number(19,6),
  confirmed varchar2(1),
  doc_curr varchar2(10),
  doc_date date,
  handwritten varchar2(1),
  diff_curr varchar2(1),
  pa_priority number(10),
  obj_type number(10),
  printed varchar2(1),
  ref1 varchar2(100),
  ref2 varchar2(100),
  comments varchar2(254),
  series varchar2(20),
  tax_date date,
  doc_num number(18),
  doc_rate number(19,6),
  doc_type varchar2(1),
  doc_total number(19,6),
  doc_total_fc number(19,6),
  canceled varchar2(1),
  doc_due_date date,
  doc_time number(10),
  cntct_code varchar2(20),
  update_date date,
  create_date date,
  status_2 varchar2(1),
  pay_mth varchar2(20),
  hand_written varchar2(1),
  serie_type varchar2(20),
  esfa_status varchar2(1),
  doc_entry_hh number(18)
);

create table t_payment_checks (
  doc_entry number(18),
  line_num number(10),
  system_company_id varchar2(20),
  doc_num number(18),
  account_num varchar2(50),
  banck_code varchar2(30),
  branch varchar2(50),
  check_acount varchar2(50),
  country_code varchar2(3),
  details varchar2(254),
  due_date date,
  check_num number(18),
  trnsfrable varchar2(1),
  check_sum number(19,6),
  currency varchar2(10),
  doc_rate number(19,6),
  inv_type number(10),
  check_date date,
  deposit_type varchar2(20),
  deposit_bank varchar2(30),
  receipt_num varchar2(50),
  deposit_sum number(19,6),
  deposit_date date,
  status_2 varchar2(1),
  inv_doc_num number(18),
  inv_serie varchar2(20),
  dep_doc_num number(18),
  dep_serie varchar2(20)
);

create table t_payment_credits (
  doc_entry number(18),
  line_num number(10),
  system_company_id varchar2(20),
  doc_num number(18),
  account_num varchar2(50),
  banck_code varchar2(30),
  branch varchar2(50),
  check_acount varchar2(50),
  country_code varchar2(3),
  details varchar2(254),
  due_date date,
  check_num number(18),
  trnsfrable varchar2(1),
  check_sum number(19,6),
  currency varchar2(10),
  doc_rate number(19,6),
  inv_type number(10),
  check_date date,
  deposit_type varchar2(20),
  deposit_bank varchar2(30),
  receipt_num varchar2(50),
  deposit_sum number(19,6),
  deposit_date date,
  status_2 varchar2(1),
  inv_doc_num number(18),
  inv_serie varchar2(20),
  dep_doc_num number(18),
  dep_serie varchar2(20)
);

create table t_payment_invoices (
  doc_entry number(18),
  line_num number(10),
  system_company_id varchar2(20),
  doc_num number(18),
  applied_fc number(19,6),
  discount_rate number(19,6),
  inv_type number(10),
  doc_rate number(19,6),
  link_date date,
  sum_applied number(19,6),
  deposit_type varchar2(20),
  deposit_bank varchar2(30),
  receipt_num varchar2(50),
  deposit_sum number(19,6),
  deposit_date date,
  status_2 varchar2(1),
  inv_doc_num number(18),
  inv_serie varchar2(20),
  dep_doc_num number(18),
  dep_serie varchar2(20)
);

create table t_payment_x_deposit (
  doc_entry number(18),
  system_company_id varchar2(20),
  line_num number(10),
  applied_fc number(19,6),
  inv_type varchar2(20),
  doc_rate number(19,6),
  link_date date,
  sum_applied number(19,6),
  deposit_type varchar2(20),
  bank_id varchar2(30),
  account_num varchar2(50),
  deposit_sum number(19,6),
  deposit_date date,
  status varchar2(1),
  inv_doc_num number(18),
  inv_serie varchar2(20),
  deposit_num varchar2(50)
);

create table t_payment_x_supply (
  doc_entry number(18),
  system_company_id varchar2(20),
  line_num number(10),
  applied_fc number(19,6),
  inv_type varchar2(20),
  doc_rate number(19,6),
  link_date date,
  sum_applied number(19,6),
  deposit_type varchar2(20),
  bank_id varchar2(30),
  account_num varchar2(50),
  suppy_sum number(19,6),
  supply_date date,
  status varchar2(1),
  inv_doc_num number(18),
  inv_serie varchar2(20),
  supply_num varchar2(50),
  inv_doc_entry number(18)
);

create table t_internal_reconciliation (
  doc_entry number(18),
  doc_entry_pymt number(18),
  system_company_id varchar2(20),
  inv_erp varchar2(20),
  inv_doc_entry number(18),
  inv_doc_num number(18),
  inv_serie varchar2(20),
  target_type varchar2(20),
  target_erp varchar2(20),
  target_doc_entry number(18),
  target_doc_num number(18),
  target_serie varchar2(20),
  rec_total number(19,6),
  esfa_status varchar2(1)
);

create sequence s_bank_deposit start with 1;
create table t_bank_deposit (
  doc_entry number(18) primary key,
  system_company_id varchar2(20),
  bank_id varchar2(30),
  user_id varchar2(30),
  receipt_num varchar2(50),
  amount number(19,6),
  date_ date,
  deposit_type varchar2(20),
  account_num varchar2(50),
  check_sum number(19,6),
  status varchar2(1),
  cash_sum number(19,6),
  printed varchar2(1),
  serie_type varchar2(20),
  serie_id varchar2(20),
  doc_num number(18),
  sync varchar2(1),
  times_printed number(10),
  canceled varchar2(1),
  route_id varchar2(20),
  esfa_status varchar2(1),
  doc_entry_hh number(18),
  item_group varchar2(20)
);

create table t_bank_deposit_row (
  doc_entry number(18),
  system_company_id varchar2(20),
  bank_id varchar2(30),
  receipt_num varchar2(50),
  account_num varchar2(50),
  cash_sum number(19,6),
  check_sum number(19,6),
  amount number(19,6),
  doc_entry_hh number(18)
);

create sequence s_expenses start with 1;
create table t_expense (
  doc_entry number(18) primary key,
  system_company_id varchar2(20),
  route_id varchar2(20),
  doc_num number(18),
  canceled varchar2(1),
  printed varchar2(1),
  doc_date date,
  slp_code varchar2(20),
  slp_name varchar2(155),
  cancel_date date,
  update_date date,
  esfa_status varchar2(1)
);

create table t_expenses_detail (
  doc_entry number(18),
  system_company_id varchar2(20),
  id_expense number(18),
  type_expense varchar2(20),
  expense_name varchar2(100),
  type_document number(10),
  name_document varchar2(100),
  date date,
  num_document varchar2(50),
  amount number(19,6),
  tax_type number(10),
  gas_type varchar2(20),
  galons number(19,6),
  expense number(19,6),
  iva number(19,6),
  tax1 number(19,6),
  tax2 number(19,6)
);

create table t_sale_goal_x_customer_detail (
  sale_goal_id number(18),
  system_company_id varchar2(20),
  customer_id varchar2(30),
  item_id varchar2(30),
  curr_qty number(19,6)
);

create table t_sale_goal_x_route_detail (
  sale_goal_id number(18),
  system_company_id varchar2(20),
  route_id varchar2(20),
  item_id varchar2(30),
  curr_qty number(19,6)
);

create table t_sale_goal_x_family (
  sale_goal_id number(18),
  system_company_id varchar2(20),
  route_id varchar2(20),
  family_id varchar2(30),
  curr_qty number(19,6),
  curr_amount number(19,6)
);

create table t_authorization_codes (
  authorization_code varchar2(50),
  system_company_id varchar2(20),
  route_id varchar2(20),
  sale_employee_id varchar2(30),
  status_2 number(10),
  start_date date,
  end_date date
);
