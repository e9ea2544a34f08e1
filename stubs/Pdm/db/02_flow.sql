-- Stand-in for the PDM system's workflow tables (stubs/Pdm/Workflow.vb). A flow process is an object of
-- class Flow Process (TDM_SF_PROCESS); the objects it carries are the rows of the link table
-- TDM_SF_PROCS_CONT, the process on side 1 and the object on side 2. A process has its nodes
-- (tdm_sf_node; working: the node now waits for its users' response), a node its users
-- (tdm_sf_node_user) and its responses (tdm_sf_response: a rejection or not, and the node it leads to).
-- Each part's db/*.sql seeds its processes. Safe to run again.

insert into sm_class (class_id, class_name, table_name, class_type, class_id1) values
  (4, 'Flow Process', 'TDM_SF_PROCESS', 1, null),
  (5, 'Flow Process Contents', 'TDM_SF_PROCS_CONT', 3, 4)
on conflict do nothing;
insert into sm_attribute (class_id, attr_name, attr_type, attr_order, in_primary_identifier) values
  (4, 'TDM_NAME', 'string', 1, true)
on conflict do nothing;

create table if not exists tdm_sf_process (
  object_id int primary key,
  class_id smallint not null default 4,
  tdm_name varchar(255)
);
create table if not exists tdm_sf_procs_cont (
  class_id smallint not null default 5, class_id1 smallint not null, object_id1 int not null,
  class_id2 smallint not null, object_id2 int not null,
  primary key (class_id, class_id1, object_id1, class_id2, object_id2)
);
create table if not exists tdm_sf_node (
  object_id int primary key,
  process_id int not null,
  tdm_name varchar(255) not null,
  working boolean not null default false
);
create table if not exists tdm_sf_node_user (
  node_id int not null,
  user_id int not null,
  primary key (node_id, user_id)
);
create table if not exists tdm_sf_response (
  object_id int primary key,
  node_id int not null,
  tdm_name varchar(255) not null,
  reject boolean not null default false,
  next_node_id int
);
