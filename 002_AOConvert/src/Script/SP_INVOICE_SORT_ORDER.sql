-- Run by the conversion (2013 update 248) as one batch, then executed as SETINVSORT.
-- Numbers each project's phases 1, 2, 3 ... in tree order (a parent before its children, siblings
-- by sort_order) into invoice_sort_order, and sets node_level to the depth, as
-- project_phase.fp_UpdateSortOrder does for one project.
CREATE PROCEDURE SETINVSORT
AS
BEGIN
    SET NOCOUNT ON;

    WITH phase_tree (project_phase_id, project_id, node_level, tree_path) AS
    (
        SELECT project_phase_id, project_id, 0,
               CAST(RIGHT('00000' + CAST(ISNULL(sort_order, -32768) + 32768 AS varchar(5)), 5) + CAST(project_phase_id AS varchar(36)) AS varchar(max))
        FROM project_phase
        WHERE parent_id IS NULL
        UNION ALL
        SELECT p.project_phase_id, p.project_id, t.node_level + 1,
               CAST(t.tree_path + RIGHT('00000' + CAST(ISNULL(p.sort_order, -32768) + 32768 AS varchar(5)), 5) + CAST(p.project_phase_id AS varchar(36)) AS varchar(max))
        FROM project_phase p
        INNER JOIN phase_tree t ON p.parent_id = t.project_phase_id
    )
    UPDATE project_phase
    SET invoice_sort_order = s.sort_number, node_level = s.node_level
    FROM project_phase
    INNER JOIN (SELECT project_phase_id, node_level,
                       ROW_NUMBER() OVER (PARTITION BY project_id ORDER BY tree_path) AS sort_number
                FROM phase_tree) s ON s.project_phase_id = project_phase.project_phase_id
    OPTION (MAXRECURSION 0);
END
