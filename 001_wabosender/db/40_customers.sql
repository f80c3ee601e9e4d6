-- Tables of the sets customers, inventory_task, datawarehouse, log and survey_result
-- (ClienteServicio, InventarioServicio, AnalisisServicio, BitacoraServicio, EncuestaServicio).
-- t_customer and T_USER, which they share with the orders, are in 10_orders.sql.

-- customers
create sequence s_new_customer start with 1;
create table t_new_customer (
  customer_id varchar2(50),
  route_id varchar2(20),
  system_company_id varchar2(20),
  nit varchar2(50),
  trade_name varchar2(200),
  name varchar2(200),
  company_name varchar2(200),
  address varchar2(500),
  address2 varchar2(500),
  phones varchar2(100),
  telephone varchar2(100),
  cellular varchar2(100),
  slp_code varchar2(50),
  group_id varchar2(50),
  level_id varchar2(50),
  esfa_status varchar2(1),
  day_ varchar2(20),
  week number(4),
  priority number(10),
  create_date date,
  business_type_id varchar2(50),
  zone varchar2(50),
  colony varchar2(100),
  village varchar2(100),
  small_village varchar2(100),
  canton varchar2(100),
  channel_id varchar2(50),
  credit_line number(18,2),
  e_mail varchar2(200),
  mail_address varchar2(500),
  new varchar2(1),
  birthday date,
  anniversary date,
  comments varchar2(1000),
  latitude varchar2(30),
  longitude varchar2(30),
  id_viaje number(18),
  date_created date,
  series varchar2(20),
  serie_type varchar2(20),
  cust_num number(18)
);

create table t_display_adversiting (
  date_ date,
  system_company_id varchar2(20),
  route_id varchar2(20),
  customer_id varchar2(50),
  day_2 varchar2(20),
  week varchar2(20),
  status_2 varchar2(20),
  esfa_status varchar2(1),
  slp_code varchar2(50)
);

create table t_customers_x_t_route (
  customer_id varchar2(50),
  route_id varchar2(20),
  system_company_id varchar2(20),
  day_ number(2),
  week_ number(2),
  priority number(10),
  deactivate varchar2(1),
  deactivate_comment varchar2(500)
);

create table t_address_x_customer (
  system_company_id varchar2(20),
  customer_id varchar2(50),
  name varchar2(200),
  address varchar2(500),
  zone varchar2(50),
  group_id varchar2(50),
  level_id number(10),
  zip_code varchar2(20),
  latitude varchar2(30),
  longitude varchar2(30),
  slp_code varchar2(50),
  esfa_status varchar2(1),
  error_code varchar2(20),
  error_description varchar2(1000),
  erp_reference varchar2(50),
  route_id varchar2(20),
  user_id varchar2(50)
);

create table t_contact_updates (
  contact_id varchar2(50),
  customer_id varchar2(50),
  name varchar2(200),
  comments varchar2(1000),
  route_id varchar2(20),
  esfa_status varchar2(1)
);

create table t_customer_gen_updates (
  customer_id varchar2(50),
  system_company_id varchar2(20),
  update_date date,
  telephone varchar2(100),
  address varchar2(500),
  esfa_status varchar2(1),
  route_id varchar2(20),
  slp_code varchar2(50)
);

create table t_customer_inv_updates (
  customer_id varchar2(50),
  system_company_id varchar2(20),
  update_date date,
  nit varchar2(50),
  trade_name varchar2(200),
  address2 varchar2(500),
  route_id varchar2(20),
  slp_code varchar2(50),
  esfa_status varchar2(1)
);

-- inventory_task
create table t_inventory_task (
  date_ date,
  system_company_id varchar2(20),
  route_id varchar2(20),
  done varchar2(1)
);

create sequence s_inventory_list start with 1;
create table t_inventory_list (
  doc_entry number(18) primary key,
  system_company_id varchar2(20),
  doc_num number(18),
  doc_type varchar2(20),
  canceled varchar2(1),
  printed varchar2(1),
  date_ date,
  user_id varchar2(50),
  user_name varchar2(200),
  serie_id varchar2(20),
  serie_type varchar2(20),
  update_date date,
  cancel_date date,
  warehouse_id varchar2(20),
  location_id varchar2(20),
  route_id varchar2(20),
  sync varchar2(1),
  type_document varchar2(20),
  doc_entry_hh number(18),
  times_printed number(10),
  esfa_status varchar2(1)
);

create table t_inventory_list_detail (
  system_company_id varchar2(20),
  doc_entry number(18),
  item_id varchar2(50),
  state varchar2(20),
  item_desc varchar2(200),
  id_family varchar2(50),
  dsc_family varchar2(200),
  id_flavor varchar2(50),
  dsc_flavor varchar2(200),
  id_brand varchar2(50),
  dsc_brand varchar2(200),
  qty_product number(18,6),
  stock_um varchar2(20),
  diff_bo_hh number(18,6),
  diff_hh_cnt number(18,6),
  sold_qty number(18,6),
  bonified_qty number(18,6),
  difference number(18,6),
  collect_value number(18,6),
  erp number(18,6)
);

create table t_invtask_serie_x_row (
  doc_entry number(18),
  system_company_id varchar2(20),
  line_num number(10),
  serie_num varchar2(100),
  item_id varchar2(50)
);

create sequence s_inventory_promotional start with 1;
create table t_inventory_promotional (
  doc_entry number(18) primary key,
  system_company_id varchar2(20),
  route_id varchar2(20),
  customer_id varchar2(50),
  canceled varchar2(1),
  printed varchar2(1),
  date_ date,
  user_id varchar2(50),
  user_name varchar2(200),
  update_date date,
  canceled_date date,
  warehouse_id varchar2(20),
  location_id varchar2(20),
  sync varchar2(1),
  esfa_status varchar2(1),
  doc_entry_hh number(18)
);

create table t_inventory_promotional_detail (
  system_company_id varchar2(20),
  doc_entry number(18),
  item_id varchar2(50),
  item_dsc varchar2(200),
  id_family varchar2(50),
  dsc_family varchar2(200),
  id_flavor varchar2(50),
  dsc_flavor varchar2(200),
  id_brand varchar2(50),
  dsc_brand varchar2(200),
  qty number(18,6)
);

create table t_inventory_x_customer_detail (
  system_company_id varchar2(20),
  doc_entry number(18),
  item_id varchar2(50),
  qty number(18,6)
);

create table t_rival_inventory_x_cust_det (
  system_company_id varchar2(20),
  doc_entry number(18),
  rival_grp_itm varchar2(50),
  item_id varchar2(50),
  qty number(18,6),
  amount number(18,6)
);

create sequence s_customer_consignment start with 1;
create table t_customer_consignment (
  doc_entry number(18) primary key,
  system_company_id varchar2(20),
  doc_num number(18),
  canceled varchar2(1),
  printed varchar2(1),
  doc_date date,
  doc_due_date date,
  card_code varchar2(50),
  card_name varchar2(200),
  address varchar2(500),
  doc_total number(18,6),
  series varchar2(20),
  serie_type varchar2(20),
  ref1 varchar2(100),
  ref2 varchar2(100),
  slp_code varchar2(50),
  vat_sum number(18,6),
  disc_sum number(18,6),
  disc_sum_fc number(18,6),
  create_date date,
  nit varchar2(50),
  target_doc_num number(18),
  target_series varchar2(20),
  route_id varchar2(20),
  esfa_status varchar2(1)
);

create table t_customer_consignment_row (
  system_company_id varchar2(20),
  doc_entry number(18),
  line_num number(10),
  item_code varchar2(50),
  description varchar2(200),
  family_id varchar2(50),
  family_dsc varchar2(200),
  brand_id varchar2(50),
  brand_dsc varchar2(200),
  flavor_id varchar2(50),
  flavor_dsc varchar2(200),
  lot_id varchar2(50),
  quantity number(18,6),
  input_qty number(18,6),
  original_qty number(18,6),
  price number(18,6),
  currency varchar2(10),
  line_total number(18,6),
  open_sum number(18,6),
  disc_prcnt number(18,6),
  promotional varchar2(1),
  selling_um varchar2(20),
  conversion_factor number(18,6)
);

create table t_customer_pop (
  operation_id varchar2(50),
  customer_id varchar2(50),
  system_company_id varchar2(20),
  user_id varchar2(50),
  item_id varchar2(50),
  description varchar2(200),
  warehouse_id varchar2(20),
  lot_id varchar2(50),
  status varchar2(3),
  on_hand number(18,6),
  initial_on_hand number(18,6),
  initial_date date,
  last_date date
);

-- datawarehouse
create table t_historic_drop_size (
  system_company_id varchar2(20),
  month_ number(2),
  year_ number(4),
  route_id varchar2(20),
  amount number(18,6),
  qty_invoices number(10)
);

create table t_avg_sale (
  card_code varchar2(50),
  item_code varchar2(50),
  system_company_id varchar2(20),
  avg_qty number(18,6),
  times number(10),
  route_id varchar2(20)
);

create table t_avg_sale_order (
  card_code varchar2(50),
  item_code varchar2(50),
  system_company_id varchar2(20),
  avg_qty number(18,6),
  times number(10),
  route_id varchar2(20)
);

-- log
create sequence s_log_hh start with 1;
create table t_log_hh (
  log_id number(18) primary key,
  system_company_id varchar2(20),
  card_code varchar2(50),
  card_name varchar2(200),
  address varchar2(500),
  event_id varchar2(50),
  event_description varchar2(500),
  route_id varchar2(20),
  route_description varchar2(200),
  slp_code varchar2(50),
  slp_name varchar2(200),
  supervisor_id varchar2(50),
  supervisor_name varchar2(200),
  route_kind_id varchar2(50),
  route_channel_id varchar2(50),
  start_date date,
  end_date date,
  route_date date,
  esfa_status varchar2(1),
  key1 varchar2(200),
  key2 varchar2(200),
  key3 varchar2(200),
  key4 varchar2(200),
  date_key1 date,
  longitude number(18,10),
  latitude number(18,10)
);

create table t_report (
  doc_entry number(18),
  type varchar2(20),
  system_company_id varchar2(20),
  route_id varchar2(20),
  slp_code varchar2(50),
  titulo1 varchar2(200),
  titulo2 varchar2(200),
  titulo3 varchar2(200),
  titulo4 varchar2(200),
  titulo5 varchar2(200),
  titulo6 varchar2(200),
  nit_emisor varchar2(50),
  telefono varchar2(100),
  nombre_serie varchar2(100),
  resolucion varchar2(200),
  rango_resolucion varchar2(200),
  series varchar2(20),
  serie_type varchar2(20),
  doc_num number(18),
  doc_date date,
  initial_doc_num number(18),
  final_doc_num number(18),
  total_docs number(10),
  subtotal number(18,6),
  total_gravado number(18,6),
  total_excento number(18,6),
  total_no_sujeto number(18,6),
  total_devolucion number(18,6),
  total number(18,6),
  total_credito number(18,6),
  total_contado number(18,6)
);

create sequence bitacora_clave start with 1;
create table t_password_log (
  doc_entry number(18) primary key,
  system_company_id varchar2(20),
  login_user_id varchar2(50),
  owner_user_id varchar2(50),
  date_time date,
  old_password varchar2(200),
  new_password varchar2(200)
);

-- survey_result: the route and sale employee of the package and the columns of its t_survey_result
create sequence s_survey_result start with 1;
create table t_survey_result (
  doc_entry number(18) primary key,
  route_id varchar2(20),
  sale_employee_id varchar2(50),
  system_company_id varchar2(20),
  survey_id varchar2(50),
  question_id varchar2(50),
  customer_id varchar2(50),
  answer varchar2(4000),
  date_ date
);
