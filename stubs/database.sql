-- Stand-in for the host's database: the tables and the view that the handler's SQL names, and the
set client_min_messages = warning;
-- package's reference tables, for PostgreSQL.
drop view if exists vw_location;
drop table if exists dt_facility, dt_location, dt_well, dt_sample, dt_planned_sample, dt_planned_test,
  dt_sample_plan_contract_method, rt_mth_anl_group, rt_mth_anl_group_member, rt_analyte, dt_task,
  dt_lithology, rt_remap, st_config, rt_sample_type, dt_action_level_parameter, rt_unit_conversion_factor,
  rt_qualifier, rt_file_type cascade;

create table dt_facility (facility_id serial primary key, facility_code varchar(20) not null, facility_name varchar(60),
  address_1 varchar(60), address_2 varchar(60), city varchar(30), state varchar(10), county varchar(30),
  status_flag char(1) default 'A', coord_type_code varchar(20));
create table dt_location (facility_id int not null, sys_loc_code varchar(20) not null, loc_name varchar(40),
  subfacility_code varchar(20), x_coord varchar(20), y_coord varchar(20), surf_elev varchar(20), elev_unit varchar(15),
  primary key (facility_id, sys_loc_code));
create view vw_location as select * from dt_location;
create table dt_well (facility_id int not null, sys_loc_code varchar(20) not null, top_casing_elev varchar(20));
create table dt_sample (sample_id serial primary key, facility_id int not null, sys_sample_code varchar(40) not null,
  sample_type_code varchar(10), sample_date timestamp, sys_loc_code varchar(20));
create table dt_planned_sample (sample_id serial primary key, facility_id int not null, task_code varchar(40),
  sys_sample_code varchar(40), parent_sample_code varchar(40), sample_name varchar(40), matrix_code varchar(10),
  sample_type_code varchar(10), sample_source varchar(10), sample_date timestamp, sys_loc_code varchar(20),
  sampler varchar(30), sampling_company_code varchar(20));
create table dt_planned_test (facility_id int not null, sample_id int not null, contract_method_id int, mth_anl_group_code varchar(20));
create table dt_sample_plan_contract_method (contract_method_id int primary key, analytic_method varchar(35),
  preservative varchar(20), contractor_code varchar(20));
create table rt_mth_anl_group (method_analyte_group_code varchar(20) primary key, group_type varchar(20));
create table rt_mth_anl_group_member (method_analyte_group_code varchar(20), cas_rn varchar(15));
create table rt_analyte (cas_rn varchar(15) primary key, chemical_name varchar(60));
create table dt_task (facility_id int not null, task_code varchar(40) not null, start_date timestamp, end_date timestamp);
create table dt_lithology (facility_id int not null, sys_loc_code varchar(20) not null, start_depth varchar(20), end_depth varchar(20));
create table rt_remap (remap_code varchar(20), remark varchar(255));
create table st_config (config_section varchar(100), config_key varchar(100), object_type varchar(40),
  object_value varchar(100), string_value varchar(255));
create table rt_sample_type (sample_type_code varchar(10) primary key, sample_type_class varchar(10));
create table dt_action_level_parameter (action_level_code varchar(40), param_code varchar(15), analytic_method varchar(35),
  fraction varchar(10), matrix varchar(10), unit varchar(15), warning_level double precision, warning_level_min double precision);
create table rt_unit_conversion_factor (reported_unit varchar(15), target_unit varchar(15), conversion_factor double precision);
create table rt_qualifier (qualifier varchar(10) primary key);
create table rt_file_type (file_type varchar(20) primary key, file_extension varchar(10));
