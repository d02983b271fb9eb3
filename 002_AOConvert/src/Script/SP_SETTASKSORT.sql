-- Run by the conversion (2013 update 274) as one batch, then executed as SETTASKSORT.
-- Numbers sibling tasks 1, 2, 3 ... in the order the pages list them (sort_order, then task):
-- top-level tasks per phase and task type, sub-tasks per parent task.
CREATE PROCEDURE SETTASKSORT
AS
BEGIN
    SET NOCOUNT ON;

    UPDATE project_task
    SET sort_order = s.sort_number
    FROM project_task
    INNER JOIN (SELECT project_task_id,
                       ROW_NUMBER() OVER (PARTITION BY phase_id, project_task_type_id, parent_id ORDER BY sort_order, task) AS sort_number
                FROM project_task) s ON s.project_task_id = project_task.project_task_id;
END
