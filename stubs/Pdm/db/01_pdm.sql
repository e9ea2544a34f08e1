-- Stand-in for the PDM system's own tables (stubs/Pdm): metadata, users, states, file types, sequences
-- and the SQL Server forms that PostgreSQL can hold itself. Each part's db/*.sql runs after this file
-- and adds its classes to sm_class/sm_attribute, creates their tables and seeds its rows. Safe to run
-- again.

-- Classes: object classes (class_type 1), lookup classes (2) and link classes (3).
-- An object of a class has one row in the table of its class and in the table of each super class
-- (distinct table names), each with OBJECT_ID and CLASS_ID; an attribute lives in the table of the
-- class that declares it. A link class's table has CLASS_ID, CLASS_ID1, OBJECT_ID1 (parent),
-- CLASS_ID2, OBJECT_ID2 (child) and its link attributes; class_id1/class_id2 are the classes it joins
-- (a super class stands for its sub classes). A lookup class's table has OBJECT_ID, CLASS_ID, TDM_NAME,
-- TDM_DESCRIPTION and VALUE_ORDER.
create table if not exists sm_class (
  class_id smallint primary key,
  class_name varchar(100) not null unique,
  table_name varchar(64),
  super_class_id smallint,
  class_type smallint not null default 1,
  class_id1 smallint,
  class_id2 smallint,
  is_hierarchical boolean not null default false
);

-- Attributes: attr_type is one of string, integer, float, date, boolean, lookup (ref_class_id is the
-- lookup class), reference (ref_class_id is the object class).
create table if not exists sm_attribute (
  class_id smallint not null,
  attr_name varchar(64) not null,
  attr_type varchar(16) not null default 'string',
  ref_class_id smallint,
  attr_order int not null default 0,
  in_primary_identifier boolean not null default false,
  primary key (class_id, attr_name)
);

-- Sequences: by name, or by the attribute (class and name) they number. current_value is the last
-- value given out; the next one increments its trailing number, keeping its width.
create table if not exists sm_sequence (
  seq_name varchar(100) primary key,
  class_id smallint,
  attr_name varchar(64),
  current_value varchar(64) not null default '0'
);

-- Object ids, one series for every class.
create sequence if not exists sm_object_id start 1000;

-- The PDM's own classes.
insert into sm_class (class_id, class_name, table_name, class_type) values
  (1, 'Users', 'USERS', 1),
  (2, 'State', 'STATE', 2),
  (3, 'File Type', 'FILE_TYPES', 1)
on conflict do nothing;

create table if not exists users (
  object_id int primary key,
  class_id smallint not null default 1,
  user_name varchar(64) not null unique,
  tdm_description varchar(255)
);
insert into users (object_id, user_name, tdm_description) values (1, 'admin', 'Administrator')
on conflict do nothing;

create table if not exists state (
  object_id int primary key,
  class_id smallint not null default 2,
  tdm_name varchar(64),
  tdm_description varchar(255),
  value_order int
);
insert into state (object_id, tdm_name, tdm_description, value_order) values
  (0, 'New', 'New', 0), (2, 'Checked Out', 'Checked Out', 1), (1, 'Checked In', 'Checked In', 2),
  (3, 'Released', 'Released', 3), (4, 'Obsolete', 'Obsolete', 4)
on conflict do nothing;
insert into sm_attribute (class_id, attr_name, attr_type, attr_order, in_primary_identifier) values
  (1, 'USER_NAME', 'string', 1, true), (1, 'TDM_DESCRIPTION', 'string', 2, false),
  (3, 'EXTENSION', 'string', 1, true), (3, 'DESCRIPTION', 'string', 2, false)
on conflict do nothing;

-- File types: a document's FILE_TYPE holds the OBJECT_ID of its file's type (RetrieveFileType).
create table if not exists file_types (
  object_id int primary key,
  class_id smallint not null default 3,
  extension varchar(16) not null,
  description varchar(255)
);
insert into file_types (object_id, extension, description) values
  (1, 'pdf', 'Portable Document Format'), (2, 'docx', 'Word Document'), (3, 'xlsx', 'Excel Workbook'),
  (4, 'ipt', 'Inventor Part'), (5, 'iam', 'Inventor Assembly')
on conflict do nothing;

-- SQL Server forms the parts' SQL uses and PostgreSQL can hold itself.
create table if not exists dual (dummy varchar(1));
insert into dual select 'X' where not exists (select 1 from dual);
create or replace function len(text) returns int language sql immutable as 'select length($1)';
-- LIKE on a number compares its text, as SQL Server's implicit conversion to varchar does.
create or replace function numeric_like(numeric, text) returns boolean language sql immutable as 'select $1::text like $2';
do $$
begin
  if not exists (select 1 from pg_operator
                 where oprname = '~~' and oprleft = 'numeric'::regtype and oprright = 'text'::regtype) then
    create operator ~~ (leftarg = numeric, rightarg = text, function = numeric_like);
  end if;
end
$$;
