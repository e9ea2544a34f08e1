-- Stand-in for the PDM system's integration tables (stubs/Pdm): the programs registered for file
-- types and the property mappings of integrated applications. A part's db/*.sql adds its rows. Safe
-- to run again.

-- Programs: the command line run for a file type (file_type_id: the OBJECT_ID of the file type's
-- lookup value); tool_type 0 is the application module.
create table if not exists sm_application_tool (
  tool_type smallint not null,
  file_type_id int not null,
  command_line varchar(500) not null,
  primary key (tool_type, file_type_id)
);

-- Property mappings of an application (e.g. CATIA): a group type holds groups, a group holds
-- properties (in prop_order), and a property maps to one or more class attributes, its value cut to
-- max_length. Only updatable properties are written to documents.
create table if not exists sm_property_mapping (
  application varchar(64) not null,
  group_type varchar(100) not null,
  group_name varchar(100) not null,
  property varchar(100) not null,
  description varchar(255),
  updatable boolean not null default true,
  class_id smallint not null,
  attr_name varchar(64) not null,
  max_length int not null default 255,
  prop_order int not null default 0,
  primary key (application, group_type, group_name, property, class_id, attr_name)
);
