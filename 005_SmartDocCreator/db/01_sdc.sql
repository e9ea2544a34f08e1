-- SmartDocCreator's data model in the PDM database (runs after stubs/Pdm/db/*.sql): its classes in
-- sm_class and sm_attribute, their tables, the file type lookup, a sequence, the CAD integration's
-- property mappings that the meta properties follow, and a sample assembly. The class and lookup
-- names are the values of ConfigurationSettings/Data/Default/smarteam.std.SmartDocCreator.config.xml;
-- the sample's converted files (<name>_<ext>.smgXml and .smgGeom) are in ComposerFiles/. Class ids
-- 500-599; seed object ids 9001-9099. Safe to run again.
--
-- Class ids:
--   500 Documents (DOCUMENT_CLASS; super of 501-503; every document column)   table SDC_DOCUMENTS
--   501 CATIA Documents (ASSEMBLY_CLASS: products and parts, told apart by FILE_TYPE, as the
--       jobs tell them)                                                       table SDC_DOCUMENTS
--   502 Composer Project (COMPOSER_PROJECT_CLASS)                             table SDC_DOCUMENTS
--   503 Composer File (COMPOSER_FILE_CLASS: saved view and scene files)        table SDC_DOCUMENTS
--   504 Documents Tree (link, hierarchical: product -> part, project -> product) SDC_DOCUMENTS_TREE
--   510 Item (ITEM_CLASS)                                                     table SDC_ITEMS
--   511 Specification dependency Link (SPECIFICATION_LINK_CLASS: item -> document)
--                                                                             table SDC_SPECIFICATIONS
--   512 Composer Documents (DOCUMENT_LINK_CLASS: project -> document)         table SDC_COMPOSER_DOCUMENTS
--   513 Composer Items (ITEM_LINK_CLASS: project -> item)                     table SDC_COMPOSER_ITEMS
--   520 Document File Types (lookup of FILE_TYPE: CATProduct, CATPart, Composer Project,
--       Composer View File, Composer Scene File)                              table SDC_FILE_TYPES
-- STATE is the stand-in's lookup (class 2). A revision of a document is a row with the same TDM_ID.
--
-- Sample: item ITM-0001 "Pump" specifies the assembly ASM-0001 Pump_asm.CATProduct, which holds the
-- parts PRT-0001 Housing.CATPart and PRT-0002 Impeller.CATPart (revision A; revision B is the latest
-- of the impeller), all released.

-- Classes -----------------------------------------------------------------------------------------
insert into sm_class (class_id, class_name, table_name, super_class_id, class_type, class_id1, class_id2, is_hierarchical) values
  (500, 'Documents', 'SDC_DOCUMENTS', null, 1, null, null, false),
  (501, 'CATIA Documents', 'SDC_DOCUMENTS', 500, 1, null, null, false),
  (502, 'Composer Project', 'SDC_DOCUMENTS', 500, 1, null, null, false),
  (503, 'Composer File', 'SDC_DOCUMENTS', 500, 1, null, null, false),
  (504, 'Documents Tree', 'SDC_DOCUMENTS_TREE', null, 3, 500, 500, true),
  (510, 'Item', 'SDC_ITEMS', null, 1, null, null, false),
  (511, 'Specification dependency Link', 'SDC_SPECIFICATIONS', null, 3, 510, 500, false),
  (512, 'Composer Documents', 'SDC_COMPOSER_DOCUMENTS', null, 3, 502, 500, false),
  (513, 'Composer Items', 'SDC_COMPOSER_ITEMS', null, 3, 502, 510, false),
  (520, 'Document File Types', 'SDC_FILE_TYPES', null, 2, null, null, false)
on conflict do nothing;

insert into sm_attribute (class_id, attr_name, attr_type, ref_class_id, attr_order, in_primary_identifier) values
  (500, 'TDM_ID', 'string', null, 1, true),
  (500, 'TDM_DESCRIPTION', 'string', null, 2, false),
  (500, 'REVISION', 'string', null, 3, false),
  (500, 'STATE', 'lookup', 2, 4, false),
  (500, 'FILE_TYPE', 'lookup', 520, 5, false),
  (500, 'DIRECTORY', 'string', null, 6, false),
  (500, 'FILE_NAME', 'string', null, 7, false),
  (500, 'CAD_REF_FILE_NAME', 'string', null, 8, false),
  (510, 'TDM_ID', 'string', null, 1, true),
  (510, 'TDM_DESCRIPTION', 'string', null, 2, false),
  (510, 'REVISION', 'string', null, 3, false),
  (510, 'STATE', 'lookup', 2, 4, false)
on conflict do nothing;

-- Tables ------------------------------------------------------------------------------------------
create table if not exists sdc_documents (
  object_id int primary key,
  class_id smallint not null,
  tdm_id varchar(64),
  tdm_description varchar(255),
  revision varchar(8),
  state smallint,
  file_type int,
  directory varchar(500),
  file_name varchar(255),
  cad_ref_file_name varchar(255)
);
create table if not exists sdc_items (
  object_id int primary key,
  class_id smallint not null,
  tdm_id varchar(64),
  tdm_description varchar(255),
  revision varchar(8),
  state smallint
);
create table if not exists sdc_file_types (
  object_id int primary key,
  class_id smallint not null default 520,
  tdm_name varchar(64),
  tdm_description varchar(255),
  value_order int
);
do $$
declare t text;
begin
  foreach t in array array['sdc_documents_tree', 'sdc_specifications', 'sdc_composer_documents', 'sdc_composer_items'] loop
    execute format('create table if not exists %I (class_id smallint not null, class_id1 smallint not null, object_id1 int not null,
                    class_id2 smallint not null, object_id2 int not null)', t);
  end loop;
end
$$;

-- Lookups and sequences ---------------------------------------------------------------------------
insert into sdc_file_types (object_id, tdm_name, tdm_description, value_order) values
  (1, 'CATProduct', 'CATIA assembly', 1), (2, 'CATPart', 'CATIA part', 2),
  (3, 'Composer Project', 'Composer project (.smgProj with its folder)', 3),
  (4, 'Composer View File', 'Composer view (.smgView)', 4), (5, 'Composer Scene File', 'Composer scene (.smgSce)', 5)
on conflict do nothing;

-- The program of the file type Composer Project (tool type 0, the application module): the 3D
-- viewer, by the name its program runs under. Save SMG starts it, then attaches to it.
insert into sm_application_tool (tool_type, file_type_id, command_line) values
  (0, 3, '3DVIAComposer.exe')
on conflict do nothing;

-- The IDs of new documents (saved view and scene files).
insert into sm_sequence (seq_name, class_id, attr_name, current_value) values
  ('SDC Document ID', 500, 'TDM_ID', 'DOC-0000')
on conflict do nothing;

-- The meta properties a Composer file carries: the CAD integration's group "Composer" of the group
-- type "Properties" (META_GROUP and META_GROUP_TYPE of the settings).
insert into sm_property_mapping (application, group_type, group_name, property, description, updatable, class_id, attr_name, max_length, prop_order) values
  ('CATIA', 'Properties', 'Composer', 'PartNumber', 'Part Number', true, 500, 'TDM_ID', 64, 1),
  ('CATIA', 'Properties', 'Composer', 'Description', 'Description', true, 500, 'TDM_DESCRIPTION', 255, 2),
  ('CATIA', 'Properties', 'Composer', 'Revision', 'Revision', true, 500, 'REVISION', 8, 3)
on conflict do nothing;

-- Sample ------------------------------------------------------------------------------------------
insert into sdc_items (object_id, class_id, tdm_id, tdm_description, revision, state) values
  (9001, 510, 'ITM-0001', 'Pump', 'A', 3)
on conflict do nothing;
insert into sdc_documents (object_id, class_id, tdm_id, tdm_description, revision, state, file_type, directory, file_name, cad_ref_file_name) values
  (9002, 501, 'ASM-0001', 'Pump assembly', 'A', 3, 1, null, 'Pump_asm.CATProduct', 'Pump_asm.CATProduct'),
  (9003, 501, 'PRT-0001', 'Pump housing', 'A', 3, 2, null, 'Housing.CATPart', 'Housing.CATPart'),
  (9004, 501, 'PRT-0002', 'Impeller', 'A', 3, 2, null, 'Impeller.CATPart', 'Impeller.CATPart'),
  (9005, 501, 'PRT-0002', 'Impeller, thicker blades', 'B', 3, 2, null, 'Impeller.CATPart', 'Impeller.CATPart')
on conflict do nothing;
insert into sdc_specifications (class_id, class_id1, object_id1, class_id2, object_id2)
select 511, 510, 9001, 501, 9002 where not exists (select 1 from sdc_specifications where object_id2 = 9002);
insert into sdc_documents_tree (class_id, class_id1, object_id1, class_id2, object_id2)
select 504, 501, 9002, 501, p from unnest(array[9003, 9004]) p
where not exists (select 1 from sdc_documents_tree where object_id1 = 9002);
