-- Run by the conversion (2013 update 276) as one batch, then executed as SP_CORRECTTASKSORT.
-- Corrects the tasks whose sort_order is not their place among their siblings (missing, repeated
-- or with gaps), keeping the present order (sort_order, then task).
CREATE PROCEDURE SP_CORRECTTASKSORT
AS
BEGIN
    SET NOCOUNT ON;

    UPDATE project_task
    SET sort_order = s.sort_number
    FROM project_task
    INNER JOIN (SELECT project_task_id,
                       ROW_NUMBER() OVER (PARTITION BY phase_id, project_task_type_id, parent_id ORDER BY sort_order, task) AS sort_number
                FROM project_task) s ON s.project_task_id = project_task.project_task_id
    WHERE ISNULL(project_task.sort_order, 0) <> s.sort_number;
END
