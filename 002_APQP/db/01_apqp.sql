-- APQP's data model in the PDM database (runs after stubs/Pdm/db/*.sql): its classes in sm_class and
-- sm_attribute, their tables, lookups, sequences and one small sample of each job's data. The class,
-- column and sequence names are the values of ConfigurationSettings/Data/Default/
-- smarteam.std.APQP.config.xml. Class ids 200-299; seed object ids below 1000. Safe to run again.
--
-- Class ids:
--   200 Control Plan (super of 201-203)    204 Control Plan Tree (link, hierarchical)
--   201 Control Plan Header                205 Control Plan Projects (link header -> project)
--   202 Control Plan Item                  210 FMEA (super of 211-214)
--   203 Control Plan Element               211 Design FMEA, 212 Process FMEA (headers)
--   213 Design FMEA Element, 214 Process FMEA Element
--   215 FMEA Tree (link, hierarchical)     216 FMEA Projects (link header -> project)
--   220 Gage (super of 221-222), 221 Gage Header, 222 Gage Element, 223 Gage Tree (link, hierarchical)
--   230 Parts, 231 Product
--   240 APQP Projects (super of 241-242, one table), 241 APQP Project Group, 242 APQP Project,
--   243 APQP Projects Tree (link, hierarchical)
--   250 APQP Master (lookup, super of 251-254): 251 Supplier, 252 Failure Mode, 253 Failure Effect,
--       254 Failure Cause. Their TDM_NAME/TDM_DESCRIPTION/VALUE_ORDER live in APQP_MASTER (the super
--       class's table, one row per lookup value, CLASS_ID = the sub class), which is what the supplier
--       list (ControlPlan) and the failure lists (FMEA_Report) select from; their own tables hold
--       OBJECT_ID and CLASS_ID, as FMEA_Report joins them to APQP_MASTER on OBJECT_ID.
--   260 Stage, 261 Process Flow, 262 Characteristics, 263 Vehicle, 264 Part Name, 265 FMEA SOD
--   (plain lookups; FMEA SOD values 1..10 have OBJECT_ID = TDM_NAME = the rating).
--   Users is the stand-in's class 1; APQP adds LAST_NAME and FIRST_NAME (GageReport's operators).
--
-- Project relation links (205, 216) hold the header as CLASS_ID1/OBJECT_ID1 and the project as
-- CLASS_ID2/OBJECT_ID2: the copy pages select them that way (a.CLASS_ID1 = header class,
-- a.CLASS_ID2 = project class, a.OBJECT_ID2 = project). They are not hierarchical, so a header's
-- children are its items (or elements) only.
--
-- "No value" in an integer or lookup attribute is a negative number (-1 or -2147483647), as the pages
-- test for < 0; an empty date is 0001-01-01 (the pages write Date.MinValue).

-- Classes -----------------------------------------------------------------------------------------
insert into sm_class (class_id, class_name, table_name, super_class_id, class_type, class_id1, class_id2, is_hierarchical) values
  (200, 'Control Plan', 'APQP_CP', null, 1, null, null, false),
  (201, 'Control Plan Header', 'APQP_CP_HEADER', 200, 1, null, null, false),
  (202, 'Control Plan Item', 'APQP_CP_ITEM', 200, 1, null, null, false),
  (203, 'Control Plan Element', 'APQP_CP_ELEMENT', 200, 1, null, null, false),
  (204, 'Control Plan Tree', 'APQP_CP_TREE', null, 3, 200, 200, true),
  (205, 'Control Plan Projects', 'APQP_CP_PROJECTS', null, 3, 201, 242, false),
  (210, 'FMEA', 'APQP_FMEA', null, 1, null, null, false),
  (211, 'Design FMEA', 'APQP_DFMEA', 210, 1, null, null, false),
  (212, 'Process FMEA', 'APQP_PFMEA', 210, 1, null, null, false),
  (213, 'Design FMEA Element', 'APQP_DFMEA_ELEMENT', 210, 1, null, null, false),
  (214, 'Process FMEA Element', 'APQP_PFMEA_ELEMENT', 210, 1, null, null, false),
  (215, 'FMEA Tree', 'APQP_FMEA_TREE', null, 3, 210, 210, true),
  (216, 'FMEA Projects', 'APQP_FMEA_PROJECTS', null, 3, 210, 242, false),
  (220, 'Gage', 'APQP_GAGE', null, 1, null, null, false),
  (221, 'Gage Header', 'APQP_GAGE_HEADER', 220, 1, null, null, false),
  (222, 'Gage Element', 'APQP_GAGE_ELEMENT', 220, 1, null, null, false),
  (223, 'Gage Tree', 'APQP_GAGE_TREE', null, 3, 220, 220, true),
  (230, 'Parts', 'APQP_PARTS', null, 1, null, null, false),
  (231, 'Product', 'APQP_PRODUCT', null, 1, null, null, false),
  (240, 'APQP Projects', 'APQP_PROJECTS', null, 1, null, null, false),
  (241, 'APQP Project Group', 'APQP_PROJECTS', 240, 1, null, null, false),
  (242, 'APQP Project', 'APQP_PROJECTS', 240, 1, null, null, false),
  (243, 'APQP Projects Tree', 'APQP_PROJECTS_TREE', null, 3, 240, 240, true),
  (250, 'APQP Master', 'APQP_MASTER', null, 2, null, null, false),
  (251, 'Supplier', 'APQP_SUPPLIER', 250, 2, null, null, false),
  (252, 'Failure Mode', 'APQP_FAILURE_MODE', 250, 2, null, null, false),
  (253, 'Failure Effect', 'APQP_FAILURE_EFFECT', 250, 2, null, null, false),
  (254, 'Failure Cause', 'APQP_FAILURE_CAUSE', 250, 2, null, null, false),
  (260, 'Stage', 'APQP_STAGE', null, 2, null, null, false),
  (261, 'Process Flow', 'APQP_PROCESS_FLOW', null, 2, null, null, false),
  (262, 'Characteristics', 'APQP_CHARACTERISTICS', null, 2, null, null, false),
  (263, 'Vehicle', 'APQP_VEHICLE', null, 2, null, null, false),
  (264, 'Part Name', 'APQP_PART_NAME', null, 2, null, null, false),
  (265, 'FMEA SOD', 'APQP_FMEA_SOD', null, 2, null, null, false)
on conflict do nothing;

-- Attributes --------------------------------------------------------------------------------------
insert into sm_attribute (class_id, attr_name, attr_type, ref_class_id, attr_order, in_primary_identifier) values
  -- Control Plan (all control plan objects)
  (200, 'CN_ID', 'string', null, 1, true),
  (200, 'TDM_DESCRIPTION', 'string', null, 2, false),
  (200, 'STATE', 'lookup', 2, 3, false),
  -- Control Plan Header
  (201, 'CN_STAGE', 'lookup', 260, 11, false),
  (201, 'CN_CAR_MODEL', 'lookup', 263, 12, false),
  (201, 'CN_SUPPLIER_CODE', 'lookup', 251, 13, false),
  (201, 'CN_PART', 'reference', 230, 14, false),
  (201, 'CN_CORE_TEAM', 'string', null, 15, false),
  (201, 'CN_CUSTOMER_ENGINEERING_APPR', 'date', null, 16, false),
  (201, 'CN_CUSTOMER_QUALITY_APPROVAL', 'date', null, 17, false),
  (201, 'CN_OTHER_APPROVAL_DATE', 'date', null, 18, false),
  (201, 'CN_FMEA_NO', 'string', null, 19, false),
  -- Control Plan Item
  (202, 'CN_NO', 'string', null, 11, false),
  (202, 'CN_PROCESS_FLOW', 'lookup', 261, 12, false),
  (202, 'CN_NAME', 'string', null, 13, false),
  (202, 'CN_FACILITIES', 'string', null, 14, false),
  -- Control Plan Element
  (203, 'CN_NO', 'integer', null, 11, false),
  (203, 'CN_NAME', 'string', null, 12, false),
  (203, 'CN_CHARACTERISTICS', 'lookup', 262, 13, false),
  (203, 'CN_SPECIAL', 'string', null, 14, false),
  (203, 'CN_SPECIFICATION', 'string', null, 15, false),
  (203, 'CN_EVALUATION_MEASUREMENT_TE', 'string', null, 16, false),
  (203, 'CN_FREQUENCY', 'string', null, 17, false),
  (203, 'CN_CONTROL_METHOD', 'string', null, 18, false),
  (203, 'CN_RESPONSIBLE', 'integer', null, 19, false),
  (203, 'CN_REACTION_PLAN', 'string', null, 20, false),
  (203, 'CN_REMARKS', 'string', null, 21, false),
  -- FMEA (headers and elements)
  (210, 'CN_FMEA_NO', 'string', null, 1, true),
  (210, 'TDM_DESCRIPTION', 'string', null, 2, false),
  (210, 'STATE', 'lookup', 2, 3, false),
  (210, 'CN_PART', 'reference', 230, 4, false),
  (210, 'CN_DUE_DATE', 'date', null, 5, false),
  -- Design FMEA (header); Process FMEA has the same attributes, below
  (211, 'CN_VEHICLE', 'lookup', 263, 11, false),
  (211, 'CN_MP_DATE', 'date', null, 12, false),
  (211, 'CREATION_DATE', 'date', null, 13, false),
  (211, 'CN_RESPONSIBLETEAM', 'string', null, 14, false),
  (211, 'CN_CORETEAM', 'string', null, 15, false),
  (211, 'CN_MANAGER', 'reference', 1, 16, false),
  -- Design FMEA Element; Process FMEA Element has the same attributes, below
  (213, 'CN_FUNCTION', 'string', null, 11, false),
  (213, 'CN_FAILURE_MODE', 'lookup', 252, 12, false),
  (213, 'CN_FAILURE_EFFECT', 'lookup', 253, 13, false),
  (213, 'CN_SEV', 'lookup', 265, 14, false),
  (213, 'CN_PROC_NEEDS', 'string', null, 15, false),
  (213, 'CN_FAILURE_CAUSE', 'lookup', 254, 16, false),
  (213, 'CN_OCC', 'lookup', 265, 17, false),
  (213, 'CN_CURRENT_CONTROL', 'string', null, 18, false),
  (213, 'CN_CURRENT_CONTROL2', 'string', null, 19, false),
  (213, 'CN_DET', 'lookup', 265, 20, false),
  (213, 'CN_RPN', 'integer', null, 21, false),
  (213, 'CN_RECOMMAND_ACTION', 'string', null, 22, false),
  (213, 'CN_RESPONSIBILITY', 'string', null, 23, false),
  (213, 'CN_TAKEN_ACTION', 'string', null, 24, false),
  (213, 'CN_REV_SEV', 'lookup', 265, 25, false),
  (213, 'CN_REV_OCC', 'lookup', 265, 26, false),
  (213, 'CN_REV_DET', 'lookup', 265, 27, false),
  (213, 'CN_REV_RPN', 'integer', null, 28, false),
  (213, 'CN_CONDITION', 'string', null, 29, false),
  (213, 'CN_COMMENTS', 'string', null, 30, false),
  (213, 'CN_ENGINEER', 'string', null, 31, false),
  (213, 'CN_ACTION_DATE', 'date', null, 32, false),
  (213, 'CN_REV_COMMENTS', 'string', null, 33, false),
  (213, 'USER_ID_MOD', 'reference', 1, 34, false),
  -- Gage (headers and elements)
  (220, 'CN_ID', 'string', null, 1, true),
  (220, 'TDM_DESCRIPTION', 'string', null, 2, false),
  -- Gage Header
  (221, 'CN_PART', 'reference', 230, 11, false),
  (221, 'CN_SPEC', 'string', null, 12, false),
  (221, 'CN_CHARACTER', 'string', null, 13, false),
  (221, 'CN_TOLERANCE', 'string', null, 14, false),
  -- Gage Element: the operator and CN_<trial><part>, trials 1-3 by parts 01-10
  (222, 'TDM_ORG_USER_ID', 'reference', 1, 11, false),
  (222, 'CN_101', 'float', null, 12, false), (222, 'CN_102', 'float', null, 13, false),
  (222, 'CN_103', 'float', null, 14, false), (222, 'CN_104', 'float', null, 15, false),
  (222, 'CN_105', 'float', null, 16, false), (222, 'CN_106', 'float', null, 17, false),
  (222, 'CN_107', 'float', null, 18, false), (222, 'CN_108', 'float', null, 19, false),
  (222, 'CN_109', 'float', null, 20, false), (222, 'CN_110', 'float', null, 21, false),
  (222, 'CN_201', 'float', null, 22, false), (222, 'CN_202', 'float', null, 23, false),
  (222, 'CN_203', 'float', null, 24, false), (222, 'CN_204', 'float', null, 25, false),
  (222, 'CN_205', 'float', null, 26, false), (222, 'CN_206', 'float', null, 27, false),
  (222, 'CN_207', 'float', null, 28, false), (222, 'CN_208', 'float', null, 29, false),
  (222, 'CN_209', 'float', null, 30, false), (222, 'CN_210', 'float', null, 31, false),
  (222, 'CN_301', 'float', null, 32, false), (222, 'CN_302', 'float', null, 33, false),
  (222, 'CN_303', 'float', null, 34, false), (222, 'CN_304', 'float', null, 35, false),
  (222, 'CN_305', 'float', null, 36, false), (222, 'CN_306', 'float', null, 37, false),
  (222, 'CN_307', 'float', null, 38, false), (222, 'CN_308', 'float', null, 39, false),
  (222, 'CN_309', 'float', null, 40, false), (222, 'CN_310', 'float', null, 41, false),
  -- Parts
  (230, 'CN_PART_NUMBER', 'string', null, 1, true),
  (230, 'TDM_DESCRIPTION', 'string', null, 2, false),
  -- APQP Projects (groups and projects)
  (240, 'CN_PROJECT_CODE', 'string', null, 1, true),
  (240, 'CN_PROJECT_NM', 'string', null, 2, false),
  -- Lookups
  (250, 'TDM_NAME', 'string', null, 1, false),
  (250, 'TDM_DESCRIPTION', 'string', null, 2, false),
  (250, 'VALUE_ORDER', 'integer', null, 3, false),
  (260, 'TDM_NAME', 'string', null, 1, false),
  (260, 'TDM_DESCRIPTION', 'string', null, 2, false),
  (260, 'VALUE_ORDER', 'integer', null, 3, false),
  (261, 'TDM_NAME', 'string', null, 1, false),
  (261, 'TDM_DESCRIPTION', 'string', null, 2, false),
  (261, 'VALUE_ORDER', 'integer', null, 3, false),
  (262, 'TDM_NAME', 'string', null, 1, false),
  (262, 'TDM_DESCRIPTION', 'string', null, 2, false),
  (262, 'VALUE_ORDER', 'integer', null, 3, false),
  (263, 'TDM_NAME', 'string', null, 1, false),
  (263, 'TDM_DESCRIPTION', 'string', null, 2, false),
  (263, 'VALUE_ORDER', 'integer', null, 3, false),
  (264, 'TDM_NAME', 'string', null, 1, false),
  (264, 'TDM_DESCRIPTION', 'string', null, 2, false),
  (264, 'VALUE_ORDER', 'integer', null, 3, false),
  (264, 'CN_STD_NAME', 'string', null, 4, false),
  (265, 'TDM_NAME', 'string', null, 1, false),
  (265, 'TDM_DESCRIPTION', 'string', null, 2, false),
  (265, 'VALUE_ORDER', 'integer', null, 3, false),
  -- Users (the stand-in's class 1): the operator's name on the Gage R&R report
  (1, 'LAST_NAME', 'string', null, 3, false),
  (1, 'FIRST_NAME', 'string', null, 4, false)
on conflict do nothing;
-- The Process FMEA header and element carry the Design FMEA's attributes.
insert into sm_attribute (class_id, attr_name, attr_type, ref_class_id, attr_order, in_primary_identifier)
select case class_id when 211 then 212 else 214 end, attr_name, attr_type, ref_class_id, attr_order, in_primary_identifier
from sm_attribute where class_id in (211, 213)
on conflict do nothing;

-- Tables ------------------------------------------------------------------------------------------
alter table users add column if not exists last_name varchar(64);
alter table users add column if not exists first_name varchar(64);

create table if not exists apqp_cp (
  object_id int primary key,
  class_id smallint not null,
  cn_id varchar(64),
  tdm_description varchar(255),
  state smallint
);
create table if not exists apqp_cp_header (
  object_id int primary key,
  class_id smallint not null,
  cn_stage int,
  cn_car_model int,
  cn_supplier_code int,
  cn_part int,
  cn_core_team varchar(255),
  cn_customer_engineering_appr timestamp,
  cn_customer_quality_approval timestamp,
  cn_other_approval_date timestamp,
  cn_fmea_no varchar(64)
);
create table if not exists apqp_cp_item (
  object_id int primary key,
  class_id smallint not null,
  cn_no varchar(20),
  cn_process_flow int,
  cn_name varchar(255),
  cn_facilities varchar(255)
);
-- CN_NO is a number: ControlPlan's duplicate check compares it with an integer literal.
create table if not exists apqp_cp_element (
  object_id int primary key,
  class_id smallint not null,
  cn_no int,
  cn_name varchar(255),
  cn_characteristics int,
  cn_special varchar(64),
  cn_specification varchar(255),
  cn_evaluation_measurement_te varchar(255),
  cn_frequency varchar(255),
  cn_control_method varchar(255),
  cn_responsible int,
  cn_reaction_plan varchar(255),
  cn_remarks varchar(255)
);

create table if not exists apqp_fmea (
  object_id int primary key,
  class_id smallint not null,
  cn_fmea_no varchar(64),
  tdm_description varchar(500),
  state smallint,
  cn_part int,
  cn_due_date timestamp
);
create table if not exists apqp_dfmea (
  object_id int primary key,
  class_id smallint not null,
  cn_vehicle int,
  cn_mp_date timestamp,
  creation_date timestamp default current_timestamp,
  cn_responsibleteam varchar(255),
  cn_coreteam varchar(255),
  cn_manager int
);
create table if not exists apqp_pfmea (like apqp_dfmea including all);
create table if not exists apqp_dfmea_element (
  object_id int primary key,
  class_id smallint not null,
  cn_function varchar(255),
  cn_failure_mode int,
  cn_failure_effect int,
  cn_sev int,
  cn_proc_needs varchar(64),
  cn_failure_cause int,
  cn_occ int,
  cn_current_control varchar(255),
  cn_current_control2 varchar(255),
  cn_det int,
  cn_rpn int,
  cn_recommand_action varchar(255),
  cn_responsibility varchar(255),
  cn_taken_action varchar(255),
  cn_rev_sev int,
  cn_rev_occ int,
  cn_rev_det int,
  cn_rev_rpn int,
  cn_condition varchar(255),
  cn_comments varchar(255),
  cn_engineer varchar(255),
  cn_action_date timestamp,
  cn_rev_comments varchar(255),
  user_id_mod int
);
create table if not exists apqp_pfmea_element (like apqp_dfmea_element including all);

create table if not exists apqp_gage (
  object_id int primary key,
  class_id smallint not null,
  cn_id varchar(64),
  tdm_description varchar(255)
);
create table if not exists apqp_gage_header (
  object_id int primary key,
  class_id smallint not null,
  cn_part int,
  cn_spec varchar(255),
  cn_character varchar(255),
  cn_tolerance varchar(64)
);
create table if not exists apqp_gage_element (
  object_id int primary key,
  class_id smallint not null,
  tdm_org_user_id int,
  cn_101 double precision, cn_102 double precision, cn_103 double precision, cn_104 double precision,
  cn_105 double precision, cn_106 double precision, cn_107 double precision, cn_108 double precision,
  cn_109 double precision, cn_110 double precision,
  cn_201 double precision, cn_202 double precision, cn_203 double precision, cn_204 double precision,
  cn_205 double precision, cn_206 double precision, cn_207 double precision, cn_208 double precision,
  cn_209 double precision, cn_210 double precision,
  cn_301 double precision, cn_302 double precision, cn_303 double precision, cn_304 double precision,
  cn_305 double precision, cn_306 double precision, cn_307 double precision, cn_308 double precision,
  cn_309 double precision, cn_310 double precision
);

create table if not exists apqp_parts (
  object_id int primary key,
  class_id smallint not null,
  cn_part_number varchar(64),
  tdm_description varchar(255)
);
create table if not exists apqp_product (
  object_id int primary key,
  class_id smallint not null
);

create table if not exists apqp_projects (
  object_id int primary key,
  class_id smallint not null,
  cn_project_code varchar(64),
  cn_project_nm varchar(255)
);

-- Lookups
create table if not exists apqp_master (
  object_id int primary key,
  class_id smallint not null,
  tdm_name varchar(64),
  tdm_description varchar(255),
  value_order int
);
create table if not exists apqp_supplier (object_id int primary key, class_id smallint not null);
create table if not exists apqp_failure_mode (object_id int primary key, class_id smallint not null);
create table if not exists apqp_failure_effect (object_id int primary key, class_id smallint not null);
create table if not exists apqp_failure_cause (object_id int primary key, class_id smallint not null);
create table if not exists apqp_stage (
  object_id int primary key, class_id smallint not null,
  tdm_name varchar(64), tdm_description varchar(255), value_order int
);
create table if not exists apqp_process_flow (
  object_id int primary key, class_id smallint not null,
  tdm_name varchar(64), tdm_description varchar(255), value_order int
);
create table if not exists apqp_characteristics (
  object_id int primary key, class_id smallint not null,
  tdm_name varchar(64), tdm_description varchar(255), value_order int
);
create table if not exists apqp_vehicle (
  object_id int primary key, class_id smallint not null,
  tdm_name varchar(64), tdm_description varchar(255), value_order int
);
create table if not exists apqp_part_name (
  object_id int primary key, class_id smallint not null,
  tdm_name varchar(64), tdm_description varchar(255), value_order int,
  cn_std_name varchar(255)
);
create table if not exists apqp_fmea_sod (
  object_id int primary key, class_id smallint not null,
  tdm_name varchar(64), tdm_description varchar(255), value_order int
);

-- Links
create table if not exists apqp_cp_tree (
  class_id smallint not null, class_id1 smallint not null, object_id1 int not null,
  class_id2 smallint not null, object_id2 int not null,
  primary key (class_id, class_id1, object_id1, class_id2, object_id2)
);
create table if not exists apqp_cp_projects (
  class_id smallint not null, class_id1 smallint not null, object_id1 int not null,
  class_id2 smallint not null, object_id2 int not null,
  primary key (class_id, class_id1, object_id1, class_id2, object_id2)
);
create table if not exists apqp_fmea_tree (
  class_id smallint not null, class_id1 smallint not null, object_id1 int not null,
  class_id2 smallint not null, object_id2 int not null,
  primary key (class_id, class_id1, object_id1, class_id2, object_id2)
);
create table if not exists apqp_fmea_projects (
  class_id smallint not null, class_id1 smallint not null, object_id1 int not null,
  class_id2 smallint not null, object_id2 int not null,
  primary key (class_id, class_id1, object_id1, class_id2, object_id2)
);
create table if not exists apqp_gage_tree (
  class_id smallint not null, class_id1 smallint not null, object_id1 int not null,
  class_id2 smallint not null, object_id2 int not null,
  primary key (class_id, class_id1, object_id1, class_id2, object_id2)
);
create table if not exists apqp_projects_tree (
  class_id smallint not null, class_id1 smallint not null, object_id1 int not null,
  class_id2 smallint not null, object_id2 int not null,
  primary key (class_id, class_id1, object_id1, class_id2, object_id2)
);

-- Sequences ---------------------------------------------------------------------------------------
-- One series numbers CN_ID of every control plan object: CopyHeader/CopyElement ask for it by name
-- ("ControlPlan ID"), the item insert by the attribute (Control Plan, CN_ID), the element insert
-- and CopyItem through the key CP_SEQUENCE, whose value is this name.
insert into sm_sequence (seq_name, class_id, attr_name, current_value) values
  ('ControlPlan ID', 200, 'CN_ID', 'CP-000003'),
  ('FMEA Header No', null, null, 'FMEA-0002'),
  ('FMEA Element No', null, null, 'FMEA-E-0002')
on conflict do nothing;

-- Lookup values -----------------------------------------------------------------------------------
insert into apqp_stage (object_id, class_id, tdm_name, tdm_description, value_order) values
  (301, 260, 'Prototype', 'Prototype', 1),
  (302, 260, 'Pre-Launch', 'Pre-Launch', 2),
  (303, 260, 'Production', 'Production', 3)
on conflict do nothing;
insert into apqp_process_flow (object_id, class_id, tdm_name, tdm_description, value_order) values
  (311, 261, 'Operation', 'Operation', 1),
  (312, 261, 'Inspection', 'Inspection', 2),
  (313, 261, 'Transport', 'Transport', 3),
  (314, 261, 'Storage', 'Storage', 4)
on conflict do nothing;
insert into apqp_characteristics (object_id, class_id, tdm_name, tdm_description, value_order) values
  (321, 262, 'Product', 'Product', 1),
  (322, 262, 'Process', 'Process', 2)
on conflict do nothing;
insert into apqp_vehicle (object_id, class_id, tdm_name, tdm_description, value_order) values
  (331, 263, 'S1', 'Sedan S1', 1),
  (332, 263, 'U2', 'SUV U2', 2)
on conflict do nothing;
insert into apqp_part_name (object_id, class_id, tdm_name, tdm_description, value_order, cn_std_name) values
  (341, 264, 'BRACKET', 'Bracket', 1, 'Bracket'),
  (342, 264, 'HOUSING', 'Housing', 2, 'Housing')
on conflict do nothing;
insert into apqp_fmea_sod (object_id, class_id, tdm_name, tdm_description, value_order)
select n, 265, n::text, n::text, n from generate_series(1, 10) as n
on conflict do nothing;

insert into apqp_master (object_id, class_id, tdm_name, tdm_description, value_order) values
  (351, 251, 'SUP-01', 'SUP-01 Alpha Stamping', 1),
  (352, 251, 'SUP-02', 'SUP-02 Beta Molding', 2),
  (361, 252, 'FM-01', 'Crack', 1),
  (362, 252, 'FM-02', 'Deformation', 2),
  (371, 253, 'FE-01', 'Rattle noise', 1),
  (372, 253, 'FE-02', 'Bumper comes loose', 2),
  (381, 254, 'FC-01', 'Sheet too thin', 1),
  (382, 254, 'FC-02', 'Wrong bend radius', 2)
on conflict do nothing;
insert into apqp_supplier (object_id, class_id) values (351, 251), (352, 251) on conflict do nothing;
insert into apqp_failure_mode (object_id, class_id) values (361, 252), (362, 252) on conflict do nothing;
insert into apqp_failure_effect (object_id, class_id) values (371, 253), (372, 253) on conflict do nothing;
insert into apqp_failure_cause (object_id, class_id) values (381, 254), (382, 254) on conflict do nothing;

-- Sample data -------------------------------------------------------------------------------------
-- Gage R&R operators
insert into users (object_id, class_id, user_name, tdm_description, last_name, first_name) values
  (901, 1, 'apqp_op1', 'Minsu Kim', 'Kim', 'Minsu'),
  (902, 1, 'apqp_op2', 'Jiwon Lee', 'Lee', 'Jiwon'),
  (903, 1, 'apqp_op3', 'Sora Park', 'Park', 'Sora')
on conflict do nothing;

insert into apqp_parts (object_id, class_id, cn_part_number, tdm_description) values
  (401, 230, 'P-1001', 'Front Bumper Bracket'),
  (402, 230, 'P-1002', 'Rear Lamp Housing')
on conflict do nothing;

-- A project group holding two projects: PRJ-001 holds the samples, PRJ-002 is empty (a copy target).
insert into apqp_projects (object_id, class_id, cn_project_code, cn_project_nm) values
  (501, 241, 'GRP-01', 'Bumper Programs'),
  (502, 242, 'PRJ-001', 'Sedan S1 Bumper'),
  (503, 242, 'PRJ-002', 'SUV U2 Bumper')
on conflict do nothing;
insert into apqp_projects_tree (class_id, class_id1, object_id1, class_id2, object_id2) values
  (243, 241, 501, 242, 502),
  (243, 241, 501, 242, 503)
on conflict do nothing;

-- Control plan: header 601 > item 602 > element 603, in project 502
insert into apqp_cp (object_id, class_id, cn_id, tdm_description, state) values
  (601, 201, 'CP-000001', 'Front Bumper Bracket Control Plan', 0),
  (602, 202, 'CP-000002', 'Blanking', 0),
  (603, 203, 'CP-000003', 'Sheet thickness', 0)
on conflict do nothing;
insert into apqp_cp_header (object_id, class_id, cn_stage, cn_car_model, cn_supplier_code, cn_part, cn_core_team,
    cn_customer_engineering_appr, cn_customer_quality_approval, cn_other_approval_date, cn_fmea_no) values
  (601, 201, 302, 331, 351, 401, 'Quality, Production, Design',
    '2024-03-15 11:59', '2024-03-20 11:59', '0001-01-01 00:00', 'FMEA-0002')
on conflict do nothing;
insert into apqp_cp_item (object_id, class_id, cn_no, cn_process_flow, cn_name, cn_facilities) values
  (602, 202, '10', 311, 'Blanking', 'Press 200 t, die BD-01')
on conflict do nothing;
insert into apqp_cp_element (object_id, class_id, cn_no, cn_name, cn_characteristics, cn_special, cn_specification,
    cn_evaluation_measurement_te, cn_frequency, cn_control_method, cn_responsible, cn_reaction_plan, cn_remarks) values
  (603, 203, 1, 'Sheet thickness', -1, 'SC', '2.00 +/- 0.10 mm',
    'Micrometer', '5 pcs per lot', 'X-bar R chart', -1, 'Hold the lot and notify QA', 'First-piece check at set-up')
on conflict do nothing;
insert into apqp_cp_tree (class_id, class_id1, object_id1, class_id2, object_id2) values
  (204, 201, 601, 202, 602),
  (204, 202, 602, 203, 603)
on conflict do nothing;
insert into apqp_cp_projects (class_id, class_id1, object_id1, class_id2, object_id2) values
  (205, 201, 601, 242, 502)
on conflict do nothing;

-- FMEA: Design FMEA 701 > element 702 and Process FMEA 711 > element 712, in project 502
insert into apqp_fmea (object_id, class_id, cn_fmea_no, tdm_description, state, cn_part, cn_due_date) values
  (701, 211, 'FMEA-0001', 'Front Bumper Bracket Design FMEA', 0, 401, '2024-12-20 11:59'),
  (702, 213, 'FMEA-E-0001', 'Hold the bumper-Crack-Sheet too thin', 0, 401, '2024-06-30 11:59'),
  (711, 212, 'FMEA-0002', 'Front Bumper Bracket Process FMEA', 0, 401, '2024-12-20 11:59'),
  (712, 214, 'FMEA-E-0002', 'Blank and bend the bracket-Deformation-Wrong bend radius', 0, 401, '2024-07-31 11:59')
on conflict do nothing;
insert into apqp_dfmea (object_id, class_id, cn_vehicle, cn_mp_date, creation_date, cn_responsibleteam, cn_coreteam, cn_manager) values
  (701, 211, 331, '2025-03-01 11:59', '2024-01-10 09:00', 'Body Design', 'Design, Quality, Production', 1)
on conflict do nothing;
insert into apqp_pfmea (object_id, class_id, cn_vehicle, cn_mp_date, creation_date, cn_responsibleteam, cn_coreteam, cn_manager) values
  (711, 212, 331, '2025-03-01 11:59', '2024-01-15 09:00', 'Press Shop', 'Production, Quality, Maintenance', 1)
on conflict do nothing;
insert into apqp_dfmea_element (object_id, class_id, cn_function, cn_failure_mode, cn_failure_effect, cn_sev, cn_proc_needs,
    cn_failure_cause, cn_occ, cn_current_control, cn_current_control2, cn_det, cn_rpn, cn_recommand_action,
    cn_responsibility, cn_taken_action, cn_rev_sev, cn_rev_occ, cn_rev_det, cn_rev_rpn,
    cn_condition, cn_comments, cn_engineer, cn_action_date, cn_rev_comments, user_id_mod) values
  (702, 213, 'Hold the bumper', 361, 372, 7, 'SC',
    381, 4, 'Design review', 'Durability test', 3, 84, 'Raise sheet thickness to 2.0 mm',
    'Body Design', 'Not yet', -2147483647, -2147483647, -2147483647, -2147483647,
    'Rough road', 'Check with CAE', 'Minsu Kim', null, null, 1)
on conflict do nothing;
insert into apqp_pfmea_element (object_id, class_id, cn_function, cn_failure_mode, cn_failure_effect, cn_sev, cn_proc_needs,
    cn_failure_cause, cn_occ, cn_current_control, cn_current_control2, cn_det, cn_rpn, cn_recommand_action,
    cn_responsibility, cn_taken_action, cn_rev_sev, cn_rev_occ, cn_rev_det, cn_rev_rpn,
    cn_condition, cn_comments, cn_engineer, cn_action_date, cn_rev_comments, user_id_mod) values
  (712, 214, 'Blank and bend the bracket', 362, 371, 6, 'SC',
    382, 5, 'First-piece check', 'Angle gauge', 4, 120, 'Re-cut the bend die',
    'Press Shop', 'Bend die re-cut, radius checked each shift', 6, 2, 3, 36,
    'Die wear', 'Die maintenance plan updated', 'Jiwon Lee', '2024-07-15 11:59', 'Verified on 3 lots', 1)
on conflict do nothing;
insert into apqp_fmea_tree (class_id, class_id1, object_id1, class_id2, object_id2) values
  (215, 211, 701, 213, 702),
  (215, 212, 711, 214, 712)
on conflict do nothing;
insert into apqp_fmea_projects (class_id, class_id1, object_id1, class_id2, object_id2) values
  (216, 211, 701, 242, 502),
  (216, 212, 711, 242, 502)
on conflict do nothing;

-- Gage R&R: header 801 > one element per operator (802-804), 3 trials x 10 parts each
insert into apqp_gage (object_id, class_id, cn_id, tdm_description) values
  (801, 221, 'GAGE-0001', 'Micrometer MC-25'),
  (802, 222, 'GAGE-0001-A', 'Operator A'),
  (803, 222, 'GAGE-0001-B', 'Operator B'),
  (804, 222, 'GAGE-0001-C', 'Operator C')
on conflict do nothing;
insert into apqp_gage_header (object_id, class_id, cn_part, cn_spec, cn_character, cn_tolerance) values
  (801, 221, 401, '2.00 +/- 0.10 mm', 'Sheet thickness', '0.20')
on conflict do nothing;
insert into apqp_gage_element (object_id, class_id, tdm_org_user_id,
    cn_101, cn_102, cn_103, cn_104, cn_105, cn_106, cn_107, cn_108, cn_109, cn_110,
    cn_201, cn_202, cn_203, cn_204, cn_205, cn_206, cn_207, cn_208, cn_209, cn_210,
    cn_301, cn_302, cn_303, cn_304, cn_305, cn_306, cn_307, cn_308, cn_309, cn_310) values
  (802, 222, 901,
    2.014, 1.984, 2.048, 1.956, 2.029, 1.995, 2.064, 1.940, 2.021, 2.002,
    2.010, 1.986, 2.050, 1.952, 2.031, 1.992, 2.068, 1.938, 2.024, 2.004,
    2.013, 1.985, 2.046, 1.953, 2.033, 1.995, 2.069, 1.937, 2.019, 2.003),
  (803, 222, 902,
    2.017, 1.991, 2.051, 1.957, 2.033, 1.999, 2.071, 1.945, 2.026, 2.005,
    2.016, 1.987, 2.052, 1.959, 2.036, 2.000, 2.070, 1.940, 2.025, 2.008,
    2.015, 1.989, 2.055, 1.955, 2.036, 1.995, 2.073, 1.942, 2.024, 2.009),
  (804, 222, 903,
    2.007, 1.982, 2.047, 1.951, 2.030, 1.990, 2.062, 1.935, 2.019, 2.000,
    2.009, 1.985, 2.043, 1.951, 2.025, 1.993, 2.064, 1.934, 2.020, 1.999,
    2.011, 1.981, 2.045, 1.948, 2.029, 1.991, 2.067, 1.936, 2.016, 2.001)
on conflict do nothing;
insert into apqp_gage_tree (class_id, class_id1, object_id1, class_id2, object_id2) values
  (223, 221, 801, 222, 802),
  (223, 221, 801, 222, 803),
  (223, 221, 801, 222, 804)
on conflict do nothing;
