-- PMS's sample flow process (runs after 01_pms.sql; the tables are the stand-in's, stubs/Pdm/db/02_flow.sql):
-- process 71 carries schedule 101 and document 62, the deliverable of task 105 (PMS Documents). Its
-- node "75% Review" (NodeName75 of the configuration) is working; its users are the project manager
-- and the project leader; "Approve" leads on to "Final Approval", "Reject" back to "Submit". Safe to
-- run again.

insert into tdm_sf_process (object_id, class_id, tdm_name) values
  (71, 4, 'Schedule Approval')
on conflict do nothing;
insert into tdm_sf_procs_cont (class_id, class_id1, object_id1, class_id2, object_id2) values
  (5, 4, 71, 411, 101),
  (5, 4, 71, 420, 62)
on conflict do nothing;
insert into tdm_sf_node (object_id, process_id, tdm_name, working) values
  (72, 71, 'Submit', false),
  (73, 71, '75% Review', true),
  (74, 71, 'Final Approval', false)
on conflict do nothing;
insert into tdm_sf_node_user (node_id, user_id) values
  (73, 11),
  (73, 12)
on conflict do nothing;
insert into tdm_sf_response (object_id, node_id, tdm_name, reject, next_node_id) values
  (75, 73, 'Approve', false, 74),
  (76, 73, 'Reject', true, 72)
on conflict do nothing;
