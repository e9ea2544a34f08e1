-- PMS's own database routines (runs after 01_pms.sql), written from their callers in 004_PMS/src.
-- The stand-in sends "exec p a, b, 'c'" as "select p(a, b, 'c')", so the procedures are functions.
-- Safe to run again.
--
-- Work calendar (pdm.get_end_date, pdm.get_start_date, pdm.get_duration). The SQL Server branch of the
-- code calls them with the owner prefix that SELECT SYSTEM_USER gives, pdm (GetDBOwner), so they live
-- in schema pdm (role pdm's search path is public, pdm, so the unprefixed names resolve too).
-- Durations are working days counted inclusively: a task from Monday to Friday of a week without off
-- days lasts 5 days, and one that starts and ends on the same working day lasts 1 (the code moves a
-- successor to the day after its predecessor ends and then takes CN_TERM days from there). A day's
-- working part is 1 minus its YES_NO in off_day (1 = day off, 0.5 = half day off); weekends are off
-- only as off_day rows, which is how the calendar page sets them (its Saturday/Sunday buttons) and how
-- WBSClass.GetDifference counts days. The first argument names the calendar's owner: rows of project
-- 0 (the calendar the page writes, shared by all) and of that object count; callers pass a project,
-- a task or 0.

set search_path = public, pdm;

-- The part of day p_day that is off in p_id's calendar: the day's YES_NO in off_day, held to 0..1.
create or replace function pdm.day_off(p_id integer, p_day date)
returns numeric language sql stable as $$
  select coalesce(least(greatest(max(o.yes_no), 0), 1), 0) from off_day o
  where o.off_day >= p_day and o.off_day < p_day + 1 and o.project_object_id in (0, coalesce(p_id, 0))
$$;

-- The day on which p_duration working days, counted from p_from's day a day at a time in the direction
-- p_step (1 forwards, -1 backwards), are done; p_from's day itself for a duration of 0 or less.
create or replace function pdm.working_days_walk(p_id integer, p_from timestamp, p_duration numeric, p_step integer)
returns timestamp language plpgsql stable as $$
declare
  d date;
  done numeric := 0;
  n integer := 0;
begin
  if p_from is null or p_duration is null then
    return null;
  end if;
  d := p_from::date;
  if p_duration <= 0 then
    return d;
  end if;
  loop
    done := done + 1 - pdm.day_off(p_id, d);
    exit when done >= p_duration;
    d := d + p_step;
    n := n + 1;
    if n > 36600 then
      raise exception '% working days from % not reached within 100 years', p_duration, p_from;
    end if;
  end loop;
  return d;
end
$$;

-- The day on which p_duration working days, counted from p_start's day, are done.
create or replace function pdm.get_end_date(p_id integer, p_start timestamp, p_duration numeric)
returns timestamp language sql stable as $$
  select pdm.working_days_walk(p_id, p_start, p_duration, 1)
$$;

-- The day from which p_duration working days end on p_end's day (get_end_date backwards).
create or replace function pdm.get_start_date(p_id integer, p_end timestamp, p_duration numeric)
returns timestamp language sql stable as $$
  select pdm.working_days_walk(p_id, p_end, p_duration, -1)
$$;

-- The working days from p_start's day to p_end's day, both included; 0 when the end lies before the
-- start, NULL when a date is missing (a summary task without dated children).
create or replace function pdm.get_duration(p_id integer, p_start timestamp, p_end timestamp)
returns numeric language sql stable as $$
  select case when p_end::date < p_start::date then 0
              else (select trim_scale(sum(1 - pdm.day_off(p_id, g.day::date)))
                    from generate_series(p_start::date::timestamp, p_end::date::timestamp, interval '1 day') as g(day))
         end
$$;

-- The path above p_object in the task tree, for the session's roll-up (Propagation2, PropagationWeb)
-- and location tree (TaskAttrib): one tn_pms_imp row per ancestor, ILEVEL 1 for the parent and one
-- more for each level up, SON_OBJECT_ID the node below it on the path. The session's earlier rows go.
create or replace function pms_tree_imp(p_object integer, p_user integer, p_session text)
returns void language plpgsql as $$
begin
  delete from tn_pms_imp where session_name = p_session and user_id = p_user;
  insert into tn_pms_imp (session_name, user_id, ilevel, par_object_id, son_object_id)
  with recursive up (ilevel, par_object_id, son_object_id, path) as (
    select 1, t.par_object_id, t.son_object_id, array[t.son_object_id, t.par_object_id]
    from pms_tree t
    where t.son_object_id = p_object
    union all
    select u.ilevel + 1, t.par_object_id, t.son_object_id, u.path || t.par_object_id
    from up u
    join pms_tree t on t.son_object_id = u.par_object_id
    where t.par_object_id <> all (u.path)
  )
  select p_session, p_user, ilevel, par_object_id, son_object_id from up;
end
$$;

-- The tree under p_object (not p_object itself), for the session's pages and copies: one pms_expand
-- row per descendant with its parent, its class and ILEVEL 1 for the children and one more for each
-- level down. The session's earlier rows go.
create or replace function get_expand_pms(p_object integer, p_user integer, p_session text)
returns void language plpgsql as $$
begin
  delete from pms_expand where session_name = p_session and current_id = p_user;
  insert into pms_expand (current_id, session_name, ilevel, par_object_id, son_object_id, son_class_id)
  with recursive down (ilevel, par_object_id, son_object_id, path) as (
    select 1, t.par_object_id, t.son_object_id, array[t.par_object_id, t.son_object_id]
    from pms_tree t
    where t.par_object_id = p_object
    union all
    select d.ilevel + 1, t.par_object_id, t.son_object_id, d.path || t.son_object_id
    from down d
    join pms_tree t on t.par_object_id = d.son_object_id
    where t.son_object_id <> all (d.path)
  )
  select p_user, p_session, d.ilevel, d.par_object_id, d.son_object_id, p.class_id
  from down d
  left join tn_pms p on p.object_id = d.son_object_id;
end
$$;

-- Whether linking p_rel as a predecessor of p_org closes a loop (precrelation): CNT counts the tasks
-- among p_rel and its predecessors, followed through PMS_PRECTASK, that already follow p_org.
create or replace function get_expand_prc(p_rel integer, p_org integer, out cnt integer)
language plpgsql stable as $$
begin
  with recursive pre (cn_task_id, cn_reltask_id) as (
    select a.cn_task_id, a.cn_reltask_id from pms_prectask a where a.cn_task_id = p_rel
    union
    select b.cn_task_id, b.cn_reltask_id
    from pre
    join pms_prectask b on b.cn_task_id = pre.cn_reltask_id
  )
  select count(distinct pre.cn_task_id)::integer into cnt from pre where pre.cn_reltask_id = p_org;
end
$$;
