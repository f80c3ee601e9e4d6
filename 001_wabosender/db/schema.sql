-- Schema of the sales database: the tables that the program itself writes (errors, failures,
-- document checks) and the clean-up procedures that run after a pass. Oracle DDL, also taken by
-- the MariaDB stand-in in its ORACLE mode. The sets' tables are in the files beside this one.

create sequence s_proc_error start with 1;
create table t_proc_error (
  id number(18) primary key,
  description varchar2(4000),
  err_date date
);

create sequence s_failure_log start with 1;
create table t_failure_log (
  id number(18) primary key,
  last_query varchar2(4000),
  event_date date,
  message varchar2(4000),
  exception_type varchar2(400),
  origin_app varchar2(100),
  origin_method varchar2(200),
  native_error_code varchar2(50)
);

create sequence s_validate_docs_result start with 1;
create table t_validate_docs_result (
  doc_entry number(18) primary key,
  system_company_id varchar2(20),
  route_id varchar2(20),
  table_id varchar2(50),
  status varchar2(1),
  message varchar2(4000),
  incidence_date date
);

DELIMITER //
-- Keeps the first of the bank deposits that repeat a company's receipt for one account; the
-- removed deposits' rows go with them.
create or replace procedure duplicate_bank_deposit as
begin
  delete from t_bank_deposit_row
   where doc_entry in (select doc_entry from t_bank_deposit
                        where doc_entry not in (select min(doc_entry) from t_bank_deposit
                                                 group by system_company_id, bank_id, account_num, receipt_num));
  delete from t_bank_deposit
   where doc_entry not in (select * from (select min(doc_entry) from t_bank_deposit
                                           group by system_company_id, bank_id, account_num, receipt_num) k);
end;
//
-- Keeps the first of the payments that repeat a company's document number in one series; the
-- removed payments' checks, invoices, credits, deposits, supplies and reconciliations go with them.
create or replace procedure duplicate_payment as
begin
  delete from t_payment_checks where doc_entry in (select doc_entry from t_payment where doc_entry not in
                        (select min(doc_entry) from t_payment group by system_company_id, serie_type, series, doc_num));
  delete from t_payment_invoices where doc_entry in (select doc_entry from t_payment where doc_entry not in
                        (select min(doc_entry) from t_payment group by system_company_id, serie_type, series, doc_num));
  delete from t_payment_credits where doc_entry in (select doc_entry from t_payment where doc_entry not in
                        (select min(doc_entry) from t_payment group by system_company_id, serie_type, series, doc_num));
  delete from t_payment_x_deposit where doc_entry in (select doc_entry from t_payment where doc_entry not in
                        (select min(doc_entry) from t_payment group by system_company_id, serie_type, series, doc_num));
  delete from t_payment_x_supply where doc_entry in (select doc_entry from t_payment where doc_entry not in
                        (select min(doc_entry) from t_payment group by system_company_id, serie_type, series, doc_num));
  delete from t_internal_reconciliation where doc_entry in (select doc_entry from t_payment where doc_entry not in
                        (select min(doc_entry) from t_payment group by system_company_id, serie_type, series, doc_num));
  delete from t_payment
   where doc_entry not in (select * from (select min(doc_entry) from t_payment
                                           group by system_company_id, serie_type, series, doc_num) k);
end;
//
DELIMITER ;
