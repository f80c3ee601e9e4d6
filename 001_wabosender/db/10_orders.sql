-- Sales orders and returns (Servicios/OrdenServicio.vb, Servicios/RetornoServicio.vb), the stock
-- requests that follow orders, and the shared tables of routes, users, customers and companies.
-- Oracle DDL, also taken by the MariaDB stand-in in its ORACLE mode.

create table t_system_company (
  system_company_id varchar2(20) primary key,
  db_user varchar2(30)
);

create table t_route (
  route_id varchar2(20) primary key,
  system_company_id varchar2(20),
  sale_employee_id varchar2(20),
  warehouse_id varchar2(20)
);

create table t_user (
  user_id varchar2(50) primary key,
  first_name varchar2(100),
  last_name varchar2(100),
  password varchar2(200)
);

create table t_customer (
  system_company_id varchar2(20),
  customer_id varchar2(50),
  channel_id varchar2(20),
  nit varchar2(50),
  name varchar2(200),
  company_name varchar2(200),
  trade_name varchar2(200),
  contact_person varchar2(200),
  address varchar2(500),
  address2 varchar2(500),
  zone varchar2(50),
  village varchar2(100),
  phones varchar2(100),
  primary key (system_company_id, customer_id)
);

create sequence s_sale_order start with 1;
create table t_sale_order (
  doc_entry number(18) primary key,
  system_company_id varchar2(20),
  doc_num number(18),
  doc_type varchar2(10),
  canceled varchar2(1),
  hand_written varchar2(1),
  printed varchar2(1),
  object_type number(6),
  doc_date date,
  doc_due_date date,
  card_code varchar2(30),
  card_name varchar2(200),
  address varchar2(400),
  vat_sum number(19,6),
  vat_sum_fc number(19,6),
  disc_percent number(19,6),
  disc_sum number(19,6),
  disc_sum_fc number(19,6),
  doc_curr varchar2(10),
  doc_rate number(19,6),
  doc_total number(19,6),
  doc_total_fc number(19,6),
  paid_to_date number(19,6),
  paid_fc number(19,6),
  ref1 varchar2(100),
  ref2 varchar2(100),
  comments varchar2(4000),
  doc_time number(6),
  slp_code varchar2(20),
  confirmed varchar2(1),
  create_date date,
  series varchar2(20),
  serie_type varchar2(10),
  tax_date date,
  address2 varchar2(400),
  paid_sum number(19,6),
  paid_sum_fc number(19,6),
  update_date date,
  closing_date date,
  vat_date date,
  cancel_date date,
  doc_status varchar2(1),
  sync varchar2(1),
  esfa_status varchar2(1),
  error_code varchar2(50),
  error_description varchar2(4000),
  vm_reference varchar2(100),
  route_id varchar2(20),
  doc_entry_hh number(18),
  payment_method_id varchar2(20)
);

create table t_sale_order_row (
  system_company_id varchar2(20),
  doc_entry number(18),
  line_num number(9),
  target_type number(6),
  target_entry number(18),
  base_ref varchar2(30),
  base_type number(6),
  base_entry number(18),
  base_line number(9),
  line_status varchar2(1),
  item_code varchar2(30),
  description varchar2(200),
  quantity number(19,6),
  ship_date date,
  open_qty number(19,6),
  price number(19,6),
  currency varchar2(10),
  rate number(19,6),
  disc_prcnt number(19,6),
  line_total number(19,6),
  total_frgn number(19,6),
  open_sum number(19,6),
  open_sum_fc number(19,6),
  whs_code varchar2(20),
  slp_code varchar2(20),
  commission number(19,6),
  tax_status varchar2(1),
  vat_prcnt number(19,6),
  tax_type varchar2(10),
  tax_code varchar2(20),
  vat_sum number(19,6),
  vat_sum_frgn number(19,6),
  base_qty number(19,6),
  base_open_qty number(19,6),
  family_id varchar2(20),
  family_dsc varchar2(100),
  brand_id varchar2(20),
  brand_dsc varchar2(100),
  flavor_id varchar2(20),
  flavor_dsc varchar2(100),
  promotional varchar2(1),
  selling_um varchar2(20),
  acct_code varchar2(30),
  stock_um varchar2(20),
  selling_qty number(19,6),
  "EXCLUSIVE" varchar2(1),
  primary key (system_company_id, doc_entry, line_num)
);

create table t_sale_ord_x_cond_group (
  line_num number(9),
  doc_entry number(18),
  system_company_id varchar2(20),
  promo_id varchar2(30),
  condition_group_id number(18),
  prcnt_appl number(19,6),
  amount number(19,6),
  qty number(19,6),
  item_code varchar2(30),
  family_id varchar2(20),
  brand_id varchar2(20),
  flavor_id varchar2(20),
  id number(18),
  cond_qty number(19,6),
  cond_amount number(19,6)
);

create table t_signature (
  doc_entry number(18),
  system_company_id varchar2(20),
  doc_num number(18),
  series varchar2(20),
  serie_type varchar2(10),
  doc_type varchar2(10),
  object_type number(6),
  img blob
);

-- Stock requests that follow orders: gt_* under the company's db_user (PorCanal = Y), t_* for
-- the request per order (PorCanal = N).
create sequence s_stock_req start with 1;
create table gt_movbode (
  sede varchar2(20),
  tipo_doc varchar2(10),
  no_doc number(18),
  fecha date,
  status varchar2(1),
  customer_id varchar2(30),
  invoice_id varchar2(30),
  account_id varchar2(30),
  autorizado varchar2(30),
  descripcion varchar2(200),
  generado varchar2(1),
  req_date date,
  user_id varchar2(20),
  user_name varchar2(200),
  req_status varchar2(1)
);

create table gt_movbodd (
  sede varchar2(20),
  tipo_doc varchar2(10),
  no_doc number(18),
  linea number(9),
  generado varchar2(1),
  pending_id_o number(18),
  pending_id_d number(18),
  transaction_id_o number(18),
  transaction_date_o date,
  warehouse_o varchar2(20),
  location_o varchar2(20),
  anula_tr_id_o number(18),
  anula_tr_date_o date,
  transaction_id_d number(18),
  transaction_date_d date,
  warehouse_d varchar2(20),
  location_d varchar2(20),
  anula_tr_id_d number(18),
  anula_tr_date_d date,
  part_id varchar2(30),
  us_qty number(19,6),
  selling_um varchar2(20),
  status varchar2(1),
  anula_razon varchar2(200),
  anula_autorizado varchar2(30),
  anula_cantidad number(19,6),
  account_id varchar2(30),
  req_qty number(19,6),
  approved_qty number(19,6)
);

create table t_movbode (
  system_company_id varchar2(20),
  sede varchar2(20),
  tipo_doc varchar2(10),
  no_doc number(18),
  fecha date,
  status varchar2(1),
  customer_id varchar2(30),
  invoice_id varchar2(30),
  account_id varchar2(30),
  autorizado varchar2(30),
  descripcion varchar2(200),
  generado varchar2(1),
  req_date date,
  user_id varchar2(20),
  user_name varchar2(200),
  req_status varchar2(1),
  route_id varchar2(20),
  esfa_doc_num number(18),
  esfa_series varchar2(20)
);

create table t_movbodd as select * from gt_movbodd where 1 = 0;
alter table t_movbodd add system_company_id varchar2(20);

create sequence s_return start with 1;
create table t_return as select * from t_sale_order where 1 = 0;
alter table t_return add primary key (doc_entry);
alter table t_return drop column error_code;
alter table t_return drop column error_description;
alter table t_return drop column vm_reference;
alter table t_return drop column doc_entry_hh;
alter table t_return add times_printed number(6);
alter table t_return add doc_entry_bo number(18);
alter table t_return add id_viaje number(18);
alter table t_return add item_group number(9);
alter table t_return add nit varchar2(30);
alter table t_return add target_doc_num number(18);
alter table t_return add target_series varchar2(20);
alter table t_return add reason_id varchar2(20);
alter table t_return add reason_description varchar2(200);

create table t_return_row as select * from t_sale_order_row where 1 = 0;
alter table t_return_row add primary key (system_company_id, doc_entry, line_num);
