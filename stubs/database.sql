-- Stand-in for the host's database: only the tables and columns the handler reads or writes.
-- Make one with: sqlite3 FILE < stubs/database.sql
create table dt_location (facility_id integer, sys_loc_code text);
create table dt_sample (sample_id integer primary key, facility_id integer, sys_sample_code text, ebatch integer);
create table dt_test (test_id integer primary key, sample_id integer, analytic_method text, analysis_date datetime, fraction text);
create table dt_chain_of_custody (chain_of_custody_id integer primary key, facility_id integer, chain_of_custody text);
create table rt_analyte (cas_rn text primary key, chemical_name text);
create table rt_company (company_code text primary key, company_name text);
create table rt_analyte_detail (cas_rn text, analyte_type text, param_code text, remark text, status_flag text);
create table rt_matrix_class (matrix_class text primary key, matrix_class_desc text, status_flag text, ebatch integer);
-- The id sequences behind Connection.NewId: the last id each one gave.
create table id_sequence (name text primary key, last_id integer not null);
