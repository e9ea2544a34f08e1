-- PMS's data model in the PDM database (runs after stubs/Pdm/db/*.sql): its classes in sm_class and
-- sm_attribute, their tables, the work tables its SQL fills, lookups, sequences, the user columns and
-- groups the pages read, and one small sample project. The class, column and sequence names are the
-- values of ConfigurationSettings/Data/Default/smarteam.std.SmartProject.config.xml. Class ids
-- 400-499; seed object ids below 300 (APQP's seeds are 301-999). Safe to run again.
--
-- Class ids:
--   400 Projects (PRJ_CLASS; super of 401-402; ID, code, name, status, OEM)   table TN_PROJECTS
--   401 Project Group (PRJ_FOLDER_CLASS)                                          table TN_PROJECTS
--   402 Project (PRJ_LEAF_CLASS; its start and end in its own table)             table TN_PROJECT
--   403 Projects Tree (link, hierarchical: group -> project)                     table TN_PROJECTS_TREE
--   410 PMS (PMS_CLASS; super of 411-412; every schedule and task column)        table TN_PMS
--   411 Schedule (a schedule revision: the root of a task tree; division, phases) table TN_SCHEDULE
--   412 Task (TASK_CLASS; cost type, additional cost, division, OEM flags)       table TN_TASK
--   413 PMS Tree (link, hierarchical: the task tree)                             table PMS_TREE
--   414 PMS Dependent Of (link task -> sub-schedule, CN_WEIGHT)                  table TN_PMS_DEPENDENT_OF
--   420 Document (DOC_CLASS)                                                     table TN_DOCUMENT
--   421 Document Folder (DOC_FOLDER_CLASS; sub class of Document)                table TN_DOCUMENT
--   422 Document Tree (link, hierarchical: folder -> document)                   table TN_DOCUMENT_TREE
--   430 PMS Projects Relation (PMS_PRJ_REL; link schedule -> project)            table TN_PMS_PROJECTS
--   431 Users Projects (USR_PRJ_REL; link project -> user, CN_LINK_TYPE)         table TN_USERS_PROJECTS
--   432 PMS Documents (PMS_DOC_REL; link task -> deliverable, CN_WEIGHT)         table TN_PMS_DOCUMENTS
--   433 Document Projects (DOC_PRJ_REL; link document -> project)                table TN_DOCUMENT_PROJECTS
--   440 Project Link Type (lookup: "Project Manager", "Project Leader", "PMS Engineer")
--   441 Project Status (lookup), 442 Division (lookup; the DivisionName attribute CN_DIVISION)
--   Users is the stand-in's class 1; PMS adds LOGIN, names, title, division, contact, skills, daily rate.
--
-- Trees: the code reads a hierarchical link table by PAR_OBJECT_ID and SON_OBJECT_ID (PMS_TREE, and the
-- deliverables' TreeClassName table in DocTree), so those two tables carry them as columns generated
-- from OBJECT_ID1 and OBJECT_ID2; the stand-in writes and reads the link columns only.
-- PMS Dependent Of links are selected by OBJECT_ID (Scheduling, SubProject): that table carries one,
-- given from the stand-in's id series.
-- Work tables filled by the routines in 02_pms_routines.sql, keyed by session name and user id:
-- pms_expand (get_expand_pms: the tree under an object) and tn_pms_imp (pms_tree_imp: the path above
-- an object). PMS_PRECTASK holds precedence (CN_TASK_ID follows CN_RELTASK_ID by CN_RELATION FS, FF,
-- SS or SF), PMS_TASKUSER the engineers of a task (its column order is the one WBSClass's
-- INSERT ... SELECT copies), off_day the work calendar (YES_NO 1 = day off, 0.5 = half day off;
-- PROJECT_OBJECT_ID 0 = the calendar every project shares, the one the calendar page writes).
--
-- The code prefixes its own functions with the owner that SELECT SYSTEM_USER gives (pdm): they live in
-- schema pdm (02_pms_routines.sql). Because a schema named like the user comes first in the default
-- search path, role pdm gets search_path public, pdm, so tables keep being created in public.

alter role pdm set search_path = public, pdm;
set search_path = public, pdm;
create schema if not exists pdm;

-- SQL Server's + on strings ('L' + b.login, c.cn_wbs_code + ': ' + c.<name>).
create or replace function text_plus(text, text) returns text language sql immutable as 'select $1 || $2';
do $$
begin
  if not exists (select 1 from pg_operator
                 where oprname = '+' and oprleft = 'text'::regtype and oprright = 'text'::regtype) then
    create operator + (leftarg = text, rightarg = text, function = text_plus);
  end if;
end
$$;

-- Classes -----------------------------------------------------------------------------------------
insert into sm_class (class_id, class_name, table_name, super_class_id, class_type, class_id1, class_id2, is_hierarchical) values
  (400, 'Projects', 'TN_PROJECTS', null, 1, null, null, false),
  (401, 'Project Group', 'TN_PROJECTS', 400, 1, null, null, false),
  (402, 'Project', 'TN_PROJECT', 400, 1, null, null, false),
  (403, 'Projects Tree', 'TN_PROJECTS_TREE', null, 3, 400, 400, true),
  (410, 'PMS', 'TN_PMS', null, 1, null, null, false),
  (411, 'Schedule', 'TN_SCHEDULE', 410, 1, null, null, false),
  (412, 'Task', 'TN_TASK', 410, 1, null, null, false),
  (413, 'PMS Tree', 'PMS_TREE', null, 3, 410, 410, true),
  (414, 'PMS Dependent Of', 'TN_PMS_DEPENDENT_OF', null, 3, 410, 411, false),
  (420, 'Document', 'TN_DOCUMENT', null, 1, null, null, false),
  (421, 'Document Folder', 'TN_DOCUMENT', 420, 1, null, null, false),
  (422, 'Document Tree', 'TN_DOCUMENT_TREE', null, 3, 420, 420, true),
  (430, 'PMS Projects Relation', 'TN_PMS_PROJECTS', null, 3, 410, 400, false),
  (431, 'Users Projects', 'TN_USERS_PROJECTS', null, 3, 400, 1, false),
  (432, 'PMS Documents', 'TN_PMS_DOCUMENTS', null, 3, 410, 420, false),
  (433, 'Document Projects', 'TN_DOCUMENT_PROJECTS', null, 3, 420, 400, false),
  (440, 'Project Link Type', 'TN_PROJECT_LINK_TYPE', null, 2, null, null, false),
  (441, 'Project Status', 'TN_PROJECT_STATUS', null, 2, null, null, false),
  (442, 'Division', 'TN_DIVISION', null, 2, null, null, false)
on conflict do nothing;

-- Attributes --------------------------------------------------------------------------------------
insert into sm_attribute (class_id, attr_name, attr_type, ref_class_id, attr_order, in_primary_identifier) values
  -- Projects (groups and projects)
  (400, 'CN_PRJ_ID', 'string', null, 1, true),
  (400, 'CN_PROJECT_CODE', 'string', null, 2, false),
  (400, 'CN_PROJECT_NM', 'string', null, 3, false),
  (400, 'REVISION', 'string', null, 4, false),
  (400, 'CN_STATUS', 'lookup', 441, 5, false),
  (400, 'CN_OEM_NAME', 'integer', null, 6, false),
  (400, 'CN_COMMENT', 'string', null, 7, false),
  (400, 'CN_PROJECT_COMNT', 'string', null, 8, false),
  -- Project: start and end
  (402, 'CN_UNT_SYR', 'date', null, 11, false),
  (402, 'CN_UNT_END', 'date', null, 12, false),
  -- PMS (schedules and tasks)
  (410, 'CN_PMS_ID', 'string', null, 1, true),
  (410, 'CN_PMS_NAME', 'string', null, 2, false),
  (410, 'REVISION', 'string', null, 3, false),
  (410, 'STATE', 'lookup', 2, 4, false),
  (410, 'CN_WBS_CODE', 'string', null, 5, false),
  (410, 'CN_PROJECT_ID', 'reference', 402, 6, false),
  (410, 'CN_REF_PMS_ID', 'integer', null, 7, false),
  (410, 'CN_PLAN_START', 'date', null, 8, false),
  (410, 'CN_PLAN_END', 'date', null, 9, false),
  (410, 'CN_RESULT_START', 'date', null, 10, false),
  (410, 'CN_RESULT_END', 'date', null, 11, false),
  (410, 'CN_TERM', 'float', null, 12, false),
  (410, 'CN_WEIGHT', 'float', null, 13, false),
  (410, 'CN_PROGRESS', 'float', null, 14, false),
  (410, 'CN_BUDGET', 'float', null, 15, false),
  (410, 'CN_COST', 'float', null, 16, false),
  (410, 'CN_LABOR_COST', 'float', null, 17, false),
  (410, 'CN_IS_LEAF', 'boolean', null, 18, false),
  (410, 'USER_OBJECT_ID', 'reference', 1, 19, false),
  (410, 'CN_COMMENT_PL', 'string', null, 20, false),
  (410, 'CN_COMMENT_ISSUE', 'string', null, 21, false),
  -- Schedule: division and the phase dates (SCH_UPDATE)
  (411, 'CN_DIVISION', 'lookup', 442, 31, false),
  (411, 'CN_PLAN_PL_S', 'date', null, 32, false), (411, 'CN_PLAN_PL_E', 'date', null, 33, false),
  (411, 'CN_ACTUAL_PL_S', 'date', null, 34, false), (411, 'CN_ACTUAL_PL_E', 'date', null, 35, false),
  (411, 'CN_PLAN_CD_S', 'date', null, 36, false), (411, 'CN_PLAN_CD_E', 'date', null, 37, false),
  (411, 'CN_ACTUAL_CD_S', 'date', null, 38, false), (411, 'CN_ACTUAL_CD_E', 'date', null, 39, false),
  (411, 'CN_PLAN_PD_S', 'date', null, 40, false), (411, 'CN_PLAN_PD_E', 'date', null, 41, false),
  (411, 'CN_ACTUAL_PD_S', 'date', null, 42, false), (411, 'CN_ACTUAL_PD_E', 'date', null, 43, false),
  (411, 'CN_PLAN_PA_S', 'date', null, 44, false), (411, 'CN_PLAN_PA_E', 'date', null, 45, false),
  (411, 'CN_ACTUAL_PA_S', 'date', null, 46, false), (411, 'CN_ACTUAL_PA_E', 'date', null, 47, false),
  (411, 'CN_PLAN_PE_S', 'date', null, 48, false), (411, 'CN_PLAN_PE_E', 'date', null, 49, false),
  (411, 'CN_ACTUAL_PE_S', 'date', null, 50, false), (411, 'CN_ACTUAL_PE_E', 'date', null, 51, false),
  (411, 'CN_PLAN_PP_S', 'date', null, 52, false), (411, 'CN_PLAN_PP_E', 'date', null, 53, false),
  (411, 'CN_ACTUAL_PP_S', 'date', null, 54, false), (411, 'CN_ACTUAL_PP_E', 'date', null, 55, false),
  -- Task
  (412, 'CN_COST_TYPE', 'string', null, 31, false),
  (412, 'CN_ADDITIONAL_COST', 'float', null, 32, false),
  (412, 'CN_DIVISION', 'lookup', 442, 33, false),
  (412, 'CN_OEM_ALPHA', 'boolean', null, 34, false),
  (412, 'CN_OEM_BETA', 'boolean', null, 35, false),
  -- Links
  (414, 'CN_WEIGHT', 'float', null, 1, false),
  (431, 'CN_LINK_TYPE', 'lookup', 440, 1, false),
  (432, 'CN_WEIGHT', 'float', null, 1, false),
  -- Document (documents and folders)
  (420, 'CN_DOC_ID', 'string', null, 1, true),
  (420, 'CN_DOC_NAME', 'string', null, 2, false),
  (420, 'REVISION', 'string', null, 3, false),
  (420, 'STATE', 'lookup', 2, 4, false),
  (420, 'USER_OBJECT_ID', 'reference', 1, 5, false),
  (420, 'CN_DOC_PRJCODE', 'string', null, 6, false),
  (420, 'CN_DOC_PRJNAME', 'string', null, 7, false),
  (420, 'FILE_NAME', 'string', null, 8, false),
  (420, 'DIRECTORY', 'string', null, 9, false),
  (420, 'FILE_TYPE', 'integer', null, 10, false),
  (420, 'CAD_REF_FILE_NAME', 'string', null, 11, false),
  -- Lookups
  (440, 'TDM_NAME', 'string', null, 1, false),
  (440, 'TDM_DESCRIPTION', 'string', null, 2, false),
  (440, 'VALUE_ORDER', 'integer', null, 3, false),
  (441, 'TDM_NAME', 'string', null, 1, false),
  (441, 'TDM_DESCRIPTION', 'string', null, 2, false),
  (441, 'VALUE_ORDER', 'integer', null, 3, false),
  (442, 'TDM_NAME', 'string', null, 1, false),
  (442, 'TDM_DESCRIPTION', 'string', null, 2, false),
  (442, 'VALUE_ORDER', 'integer', null, 3, false),
  -- Users (the stand-in's class 1)
  (1, 'LOGIN', 'string', null, 3, false),
  (1, 'LAST_NAME', 'string', null, 4, false),
  (1, 'FIRST_NAME', 'string', null, 5, false),
  (1, 'CN_KOREAN_NAME', 'string', null, 6, false),
  (1, 'USER_TITLE', 'string', null, 7, false),
  (1, 'USER_DIVISION', 'string', null, 8, false),
  (1, 'USER_PHONE', 'string', null, 9, false),
  (1, 'USER_EMAIL', 'string', null, 10, false),
  (1, 'CN_DAILY_RATE', 'float', null, 11, false),
  (1, 'CN_SKILL_CATEGORY1', 'string', null, 12, false),
  (1, 'CN_SKILL_CATEGORY2', 'string', null, 13, false),
  (1, 'CN_SKILL_SUBCATEGORY1', 'string', null, 14, false),
  (1, 'CN_SKILL_SUBCATEGORY2', 'string', null, 15, false),
  (1, 'CN_ADDITIONAL_SKILL', 'string', null, 16, false)
on conflict do nothing;

-- Tables ------------------------------------------------------------------------------------------
-- Users: LOGIN is the login name (the stand-in's USER_NAME); USER_DIVISION holds a Division TDM_NAME.
alter table users add column if not exists login varchar(64);
alter table users add column if not exists last_name varchar(64);
alter table users add column if not exists first_name varchar(64);
alter table users add column if not exists cn_korean_name varchar(64);
alter table users add column if not exists user_title varchar(64);
alter table users add column if not exists user_division varchar(64);
alter table users add column if not exists user_phone varchar(32);
alter table users add column if not exists user_email varchar(128);
alter table users add column if not exists cn_daily_rate numeric(12,2);
alter table users add column if not exists cn_skill_category1 varchar(64);
alter table users add column if not exists cn_skill_category2 varchar(64);
alter table users add column if not exists cn_skill_subcategory1 varchar(64);
alter table users add column if not exists cn_skill_subcategory2 varchar(64);
alter table users add column if not exists cn_additional_skill varchar(255);

-- Groups: group 1 is the administrators' (IsLoginUserAdmin); 'Project Creator' may create projects;
-- the groups named in TN_USER_PMS_ROLE are the roles the user pickers offer.
create table if not exists auth_groups (
  object_id int primary key,
  group_name varchar(64) not null unique
);
create table if not exists user_group (
  usr_object_id int not null,
  grp_object_id int not null,
  primary key (usr_object_id, grp_object_id)
);
create table if not exists tn_user_pms_role (
  description varchar(64) primary key
);
-- The OEMs a project is made for (Projects.CN_OEM_NAME holds an OBJECT_ID).
create table if not exists tn_oem_name (
  object_id int primary key,
  description varchar(64) not null
);

create table if not exists tn_projects (
  object_id int primary key,
  class_id smallint not null,
  cn_prj_id varchar(64),
  cn_project_code varchar(64),
  cn_project_nm varchar(255),
  revision varchar(16),
  cn_status int,
  cn_oem_name int,
  cn_comment varchar(1000),
  cn_project_comnt varchar(1000)
);
create table if not exists tn_project (
  object_id int primary key,
  class_id smallint not null,
  cn_unt_syr timestamp,
  cn_unt_end timestamp
);

create table if not exists tn_pms (
  object_id int primary key,
  class_id smallint not null,
  cn_pms_id varchar(64),
  cn_pms_name varchar(255),
  revision varchar(16),
  state smallint,
  cn_wbs_code varchar(64),
  cn_project_id int,
  cn_ref_pms_id int,
  cn_plan_start timestamp,
  cn_plan_end timestamp,
  cn_result_start timestamp,
  cn_result_end timestamp,
  cn_term numeric(8,1),
  cn_weight numeric(5,2),
  cn_progress numeric(5,0),
  cn_budget numeric(14,2),
  cn_cost numeric(14,2),
  cn_labor_cost numeric(14,2),
  cn_is_leaf boolean,
  user_object_id int,
  cn_comment_pl varchar(1000),
  cn_comment_issue varchar(1000)
);
create table if not exists tn_schedule (
  object_id int primary key,
  class_id smallint not null,
  cn_division int,
  cn_plan_pl_s timestamp, cn_plan_pl_e timestamp, cn_actual_pl_s timestamp, cn_actual_pl_e timestamp,
  cn_plan_cd_s timestamp, cn_plan_cd_e timestamp, cn_actual_cd_s timestamp, cn_actual_cd_e timestamp,
  cn_plan_pd_s timestamp, cn_plan_pd_e timestamp, cn_actual_pd_s timestamp, cn_actual_pd_e timestamp,
  cn_plan_pa_s timestamp, cn_plan_pa_e timestamp, cn_actual_pa_s timestamp, cn_actual_pa_e timestamp,
  cn_plan_pe_s timestamp, cn_plan_pe_e timestamp, cn_actual_pe_s timestamp, cn_actual_pe_e timestamp,
  cn_plan_pp_s timestamp, cn_plan_pp_e timestamp, cn_actual_pp_s timestamp, cn_actual_pp_e timestamp
);
create table if not exists tn_task (
  object_id int primary key,
  class_id smallint not null,
  cn_cost_type varchar(64),
  cn_additional_cost numeric(14,2),
  cn_division int,
  cn_oem_alpha boolean,
  cn_oem_beta boolean
);

create table if not exists tn_document (
  object_id int primary key,
  class_id smallint not null,
  cn_doc_id varchar(64),
  cn_doc_name varchar(255),
  revision varchar(16),
  state smallint,
  user_object_id int,
  cn_doc_prjcode varchar(64),
  cn_doc_prjname varchar(255),
  file_name varchar(255) not null default '',
  directory varchar(255),
  file_type int,
  cad_ref_file_name varchar(255)
);
-- A document without a file has FILE_NAME '' (the copy compares it with ""), also when it is written
-- without one.
create or replace function tn_document_file_name() returns trigger language plpgsql as $$
begin
  new.file_name := coalesce(new.file_name, '');
  return new;
end
$$;
drop trigger if exists tn_document_file_name on tn_document;
create trigger tn_document_file_name before insert or update on tn_document
  for each row execute function tn_document_file_name();

-- Lookups
create table if not exists tn_project_link_type (
  object_id int primary key, class_id smallint not null,
  tdm_name varchar(64), tdm_description varchar(255), value_order int
);
create table if not exists tn_project_status (
  object_id int primary key, class_id smallint not null,
  tdm_name varchar(64), tdm_description varchar(255), value_order int
);
create table if not exists tn_division (
  object_id int primary key, class_id smallint not null,
  tdm_name varchar(64), tdm_description varchar(255), value_order int
);

-- Links
create table if not exists tn_projects_tree (
  class_id smallint not null, class_id1 smallint not null, object_id1 int not null,
  class_id2 smallint not null, object_id2 int not null,
  primary key (class_id, class_id1, object_id1, class_id2, object_id2)
);
create table if not exists pms_tree (
  class_id smallint not null, class_id1 smallint not null, object_id1 int not null,
  class_id2 smallint not null, object_id2 int not null,
  par_object_id int generated always as (object_id1) stored,
  son_object_id int generated always as (object_id2) stored,
  primary key (class_id, class_id1, object_id1, class_id2, object_id2)
);
create index if not exists pms_tree_son on pms_tree (object_id2);
create table if not exists tn_pms_dependent_of (
  object_id int not null unique default nextval('sm_object_id'),
  class_id smallint not null, class_id1 smallint not null, object_id1 int not null,
  class_id2 smallint not null, object_id2 int not null,
  cn_weight numeric(5,2),
  primary key (class_id, class_id1, object_id1, class_id2, object_id2)
);
create table if not exists tn_document_tree (
  class_id smallint not null, class_id1 smallint not null, object_id1 int not null,
  class_id2 smallint not null, object_id2 int not null,
  par_object_id int generated always as (object_id1) stored,
  son_object_id int generated always as (object_id2) stored,
  primary key (class_id, class_id1, object_id1, class_id2, object_id2)
);
create table if not exists tn_pms_projects (
  class_id smallint not null, class_id1 smallint not null, object_id1 int not null,
  class_id2 smallint not null, object_id2 int not null,
  primary key (class_id, class_id1, object_id1, class_id2, object_id2)
);
create table if not exists tn_users_projects (
  class_id smallint not null, class_id1 smallint not null, object_id1 int not null,
  class_id2 smallint not null, object_id2 int not null,
  cn_link_type int,
  primary key (class_id, class_id1, object_id1, class_id2, object_id2)
);
create table if not exists tn_pms_documents (
  class_id smallint not null, class_id1 smallint not null, object_id1 int not null,
  class_id2 smallint not null, object_id2 int not null,
  cn_weight numeric(5,2),
  primary key (class_id, class_id1, object_id1, class_id2, object_id2)
);
create table if not exists tn_document_projects (
  class_id smallint not null, class_id1 smallint not null, object_id1 int not null,
  class_id2 smallint not null, object_id2 int not null,
  primary key (class_id, class_id1, object_id1, class_id2, object_id2)
);

-- Precedence, engineers, calendar and the routines' work tables
create table if not exists pms_prectask (
  cn_task_id int not null,
  cn_reltask_id int not null,
  cn_relation varchar(2) not null,
  primary key (cn_task_id, cn_reltask_id)
);
create table if not exists pms_taskuser (
  cn_task_id int not null,
  cn_reluser_id int not null,
  cn_prate numeric(5,2),
  cn_delegate varchar(1)
);
create index if not exists pms_taskuser_task on pms_taskuser (cn_task_id);
create table if not exists off_day (
  project_object_id int not null default 0,
  off_day timestamp not null,
  yes_no numeric(2,1) not null,
  description varchar(255),
  primary key (project_object_id, off_day)
);
create table if not exists pms_expand (
  current_id int not null,
  session_name varchar(255) not null,
  ilevel int not null,
  par_object_id int not null,
  son_object_id int not null,
  son_class_id smallint
);
create index if not exists pms_expand_session on pms_expand (session_name, current_id);
create table if not exists tn_pms_imp (
  session_name varchar(255) not null,
  user_id int not null,
  ilevel int not null,
  par_object_id int not null,
  son_object_id int not null
);
create index if not exists tn_pms_imp_session on tn_pms_imp (session_name, user_id);

-- Sequences ---------------------------------------------------------------------------------------
insert into sm_sequence (seq_name, class_id, attr_name, current_value) values
  ('PMS ID', 410, 'CN_PMS_ID', 'PMS-000007'),
  ('Document ID', 420, 'CN_DOC_ID', 'DOC-000003')
on conflict do nothing;

-- Lookup values, groups, OEMs ---------------------------------------------------------------------
insert into tn_project_link_type (object_id, class_id, tdm_name, tdm_description, value_order) values
  (21, 440, 'Project Manager', 'Project Manager', 1),
  (22, 440, 'Project Leader', 'Project Leader', 2),
  (23, 440, 'PMS Engineer', 'PMS Engineer', 3)
on conflict do nothing;
insert into tn_project_status (object_id, class_id, tdm_name, tdm_description, value_order) values
  (24, 441, 'Planning', 'Planning', 1),
  (25, 441, 'In Progress', 'In Progress', 2),
  (26, 441, 'Closed', 'Closed', 3)
on conflict do nothing;
insert into tn_division (object_id, class_id, tdm_name, tdm_description, value_order) values
  (27, 442, 'Design', 'Design', 1),
  (28, 442, 'Production', 'Production', 2)
on conflict do nothing;

insert into auth_groups (object_id, group_name) values
  (1, 'Administrators'),
  (2, 'Project Creator'),
  (3, 'Project Manager'),
  (4, 'Project Leader'),
  (5, 'PMS Engineer')
on conflict do nothing;
insert into tn_user_pms_role (description) values
  ('Project Manager'), ('Project Leader'), ('PMS Engineer')
on conflict do nothing;
insert into tn_oem_name (object_id, description) values
  (41, 'Alpha Motors'),
  (42, 'Beta Trucks')
on conflict do nothing;

-- Sample data -------------------------------------------------------------------------------------
-- Users: a project manager, a project leader and two engineers; admin may create projects.
update users set login = user_name where login is null;
update users set user_email = 'admin@example.com', user_division = 'Design' where login = 'admin' and user_email is null;
insert into users (object_id, class_id, user_name, tdm_description, login, last_name, first_name, cn_korean_name,
    user_title, user_division, user_phone, user_email, cn_daily_rate, cn_skill_category1, cn_skill_category2,
    cn_skill_subcategory1, cn_skill_subcategory2, cn_additional_skill) values
  (11, 1, 'pms_pm', 'Hana Choi', 'pms_pm', 'Choi', 'Hana', 'Choi Hana', 'Program Manager', 'Design',
    '+82-2-555-0111', 'pms_pm@example.com', 300, 'Management', 'Planning', 'Program', 'Budget', 'PMP'),
  (12, 1, 'pms_pl', 'Junho Kang', 'pms_pl', 'Kang', 'Junho', 'Kang Junho', 'Chief Engineer', 'Design',
    '+82-2-555-0112', 'pms_pl@example.com', 250, 'Engineering', 'Body', 'Bumper', 'Plastics', 'CAE'),
  (13, 1, 'pms_eng1', 'Yuna Lim', 'pms_eng1', 'Lim', 'Yuna', 'Lim Yuna', 'Design Engineer', 'Design',
    '+82-2-555-0113', 'pms_eng1@example.com', 200, 'Engineering', 'CAD', 'Surface', 'Drawing', null),
  (14, 1, 'pms_eng2', 'Seojin Oh', 'pms_eng2', 'Oh', 'Seojin', 'Oh Seojin', 'Process Engineer', 'Production',
    '+82-2-555-0114', 'pms_eng2@example.com', 180, 'Manufacturing', 'Tooling', 'Mold', 'Press', null)
on conflict do nothing;
insert into user_group (usr_object_id, grp_object_id) values
  (1, 1), (1, 2), (11, 2), (11, 3), (12, 4), (13, 5), (14, 5)
on conflict do nothing;

-- Work calendar, February to April 2024: every Saturday and Sunday off (as the calendar page's
-- five-day week button writes them) and the holiday of Friday 1 March.
insert into off_day (project_object_id, off_day, yes_no, description)
select 0, d, 1, case extract(isodow from d) when 7 then 'Sunday' else '' end
from generate_series(timestamp '2024-02-01', timestamp '2024-04-30', interval '1 day') as d
where extract(isodow from d) in (6, 7)
on conflict do nothing;
insert into off_day (project_object_id, off_day, yes_no, description) values
  (0, '2024-03-01', 1, 'Holiday')
on conflict do nothing;

-- A project group holding two projects: PRJ-101 has the schedule, the participants and the document
-- structure; PRJ-102 is empty (a copy target starting a month later).
insert into tn_projects (object_id, class_id, cn_prj_id, cn_project_code, cn_project_nm, revision, cn_status,
    cn_oem_name, cn_comment, cn_project_comnt) values
  (51, 401, 'P-0051', 'GRP-10', 'Bumper Programs', 'A', 25, null, null, null),
  (52, 402, 'P-0052', 'PRJ-101', 'Sedan S1 Front Bumper', 'A', 25, 41,
    'Front bumper for the S1 sedan', 'Kick-off held on 4 March'),
  (53, 402, 'P-0053', 'PRJ-102', 'SUV U2 Front Bumper', 'A', 24, 42, 'Front bumper for the U2 SUV', null)
on conflict do nothing;
insert into tn_project (object_id, class_id, cn_unt_syr, cn_unt_end) values
  (52, 402, '2024-03-04', '2024-06-28'),
  (53, 402, '2024-04-01', '2024-07-31')
on conflict do nothing;
insert into tn_projects_tree (class_id, class_id1, object_id1, class_id2, object_id2) values
  (403, 401, 51, 402, 52),
  (403, 401, 51, 402, 53)
on conflict do nothing;
insert into tn_users_projects (class_id, class_id1, object_id1, class_id2, object_id2, cn_link_type) values
  (431, 402, 52, 1, 11, 21),
  (431, 402, 52, 1, 12, 22),
  (431, 402, 52, 1, 13, 23),
  (431, 402, 52, 1, 14, 23)
on conflict do nothing;

-- Schedule 101 (revision A of PRJ-101) and its task tree; weights of siblings add up to 100, the
-- summaries hold the roll-up of their children (dates, working days, weighted progress, cost).
--   101 Front Bumper Development            04.03-29.03  20 days  progress 38
--     102 01   Planning           weight 40 04.03-15.03  10 days  progress 75
--       104 0101 Requirements     weight 50 04.03-08.03   5 days  progress 100
--       105 0102 Concept design   weight 50 11.03-15.03   5 days  progress 50
--     103 02   Design             weight 60 18.03-29.03  10 days  progress 14
--       106 0201 Detail design    weight 70 18.03-29.03  10 days  progress 20
--       107 0202 Design review    weight 30 25.03-29.03   5 days  progress 0
insert into tn_pms (object_id, class_id, cn_pms_id, cn_pms_name, revision, state, cn_wbs_code, cn_project_id,
    cn_ref_pms_id, cn_plan_start, cn_plan_end, cn_result_start, cn_result_end, cn_term, cn_weight, cn_progress,
    cn_budget, cn_cost, cn_labor_cost, cn_is_leaf, user_object_id, cn_comment_pl, cn_comment_issue) values
  (101, 411, 'PMS-000001', 'Front Bumper Development', 'A', 1, null, 52,
    101, '2024-03-04', '2024-03-29', '2024-03-04', '2024-03-08', 20, 100, 38,
    8000, 2400, 0, false, 12, null, null),
  (102, 412, 'PMS-000002', 'Planning', 'A', 1, '01', 52,
    101, '2024-03-04', '2024-03-15', '2024-03-04', '2024-03-08', 10, 40, 75,
    3000, 1800, 0, false, 12, null, null),
  (103, 412, 'PMS-000003', 'Design', 'A', 1, '02', 52,
    101, '2024-03-18', '2024-03-29', '2024-03-18', null, 10, 60, 14,
    5000, 600, 0, false, 12, null, null),
  (104, 412, 'PMS-000004', 'Requirements', 'A', 1, '0101', 52,
    101, '2024-03-04', '2024-03-08', '2024-03-04', '2024-03-08', 5, 50, 100,
    1000, 1000, 1000, true, 12, 'Signed off by the customer', null),
  (105, 412, 'PMS-000005', 'Concept design', 'A', 1, '0102', 52,
    101, '2024-03-11', '2024-03-15', '2024-03-11', null, 5, 50, 50,
    2000, 800, 800, true, 12, null, 'Styling surface arrives late'),
  (106, 412, 'PMS-000006', 'Detail design', 'A', 1, '0201', 52,
    101, '2024-03-18', '2024-03-29', '2024-03-18', null, 10, 70, 20,
    4000, 600, 600, true, 12, null, null),
  (107, 412, 'PMS-000007', 'Design review', 'A', 1, '0202', 52,
    101, '2024-03-25', '2024-03-29', null, null, 5, 30, 0,
    1000, 0, 0, true, 12, null, null)
on conflict do nothing;
insert into tn_schedule (object_id, class_id, cn_division,
    cn_plan_pl_s, cn_plan_pl_e, cn_actual_pl_s, cn_actual_pl_e,
    cn_plan_cd_s, cn_plan_cd_e, cn_actual_cd_s, cn_actual_cd_e) values
  (101, 411, 27,
    '2024-03-04', '2024-03-15', '2024-03-04', '2024-03-08',
    '2024-03-18', '2024-03-29', '2024-03-18', null)
on conflict do nothing;
insert into tn_task (object_id, class_id, cn_cost_type, cn_additional_cost, cn_division, cn_oem_alpha, cn_oem_beta) values
  (102, 412, null, 0, 27, true, false),
  (103, 412, null, 0, 27, true, false),
  (104, 412, 'Labor', 0, 27, true, false),
  (105, 412, 'Labor', 0, 27, true, true),
  (106, 412, 'Labor', 0, 27, true, false),
  (107, 412, 'Labor', 0, 28, true, false)
on conflict do nothing;
insert into pms_tree (class_id, class_id1, object_id1, class_id2, object_id2) values
  (413, 411, 101, 412, 102),
  (413, 411, 101, 412, 103),
  (413, 412, 102, 412, 104),
  (413, 412, 102, 412, 105),
  (413, 412, 103, 412, 106),
  (413, 412, 103, 412, 107)
on conflict do nothing;
insert into tn_pms_projects (class_id, class_id1, object_id1, class_id2, object_id2) values
  (430, 411, 101, 402, 52)
on conflict do nothing;

-- Precedence: the task CN_TASK_ID follows CN_RELTASK_ID (FS: starts after it ends, FF: ends no earlier,
-- SS: starts no earlier, SF: ends no earlier than it starts); the sample dates keep every rule.
insert into pms_prectask (cn_task_id, cn_reltask_id, cn_relation) values
  (105, 104, 'FS'),
  (106, 105, 'FS'),
  (106, 104, 'SS'),
  (107, 106, 'FF'),
  (107, 104, 'SF')
on conflict do nothing;

-- Engineers of the leaf tasks (CN_DELEGATE 'Y' = the one in charge; ratios of a task add up to 100).
insert into pms_taskuser (cn_task_id, cn_reluser_id, cn_prate, cn_delegate)
select v.* from (values
  (104, 13, 100.00, 'Y'),
  (105, 13, 50.00, 'Y'),
  (105, 14, 50.00, 'N'),
  (106, 14, 100.00, 'Y'),
  (107, 12, 100.00, 'Y')) as v(cn_task_id, cn_reluser_id, cn_prate, cn_delegate)
where not exists (select 1 from pms_taskuser t
                  where t.cn_task_id = v.cn_task_id and t.cn_reluser_id = v.cn_reluser_id);

-- Documents of PRJ-101: folder 61 on the project's desktop holding two documents; both are
-- deliverables of a task (the copy pages take this structure to another project).
insert into tn_document (object_id, class_id, cn_doc_id, cn_doc_name, revision, state, user_object_id,
    cn_doc_prjcode, cn_doc_prjname, file_name, directory, file_type, cad_ref_file_name) values
  (61, 421, 'DOC-000001', 'Design documents', 'A', 1, 12, 'PRJ-101', 'Sedan S1 Front Bumper', '', null, null, null),
  (62, 420, 'DOC-000002', 'Bumper concept report', 'A', 1, 13, 'PRJ-101', 'Sedan S1 Front Bumper', '', null, null, null),
  (63, 420, 'DOC-000003', 'Bumper detail drawing', 'A', 3, 14, 'PRJ-101', 'Sedan S1 Front Bumper', '', null, null, null)
on conflict do nothing;
insert into tn_document_projects (class_id, class_id1, object_id1, class_id2, object_id2) values
  (433, 421, 61, 402, 52)
on conflict do nothing;
insert into tn_document_tree (class_id, class_id1, object_id1, class_id2, object_id2) values
  (422, 421, 61, 420, 62),
  (422, 421, 61, 420, 63)
on conflict do nothing;
insert into tn_pms_documents (class_id, class_id1, object_id1, class_id2, object_id2, cn_weight) values
  (432, 412, 105, 420, 62, 100),
  (432, 412, 106, 420, 63, 100)
on conflict do nothing;
