-- SP_CORRECTTASKSORT.sql: creates SP_CORRECTTASKSORT, which the converter runs once (update 276).
-- SP_CORRECTTASKSORT renumbers the tasks of every phase 1, 2, 3 ... (project_task.sort_order) keeping their
-- present order (sort_order, then task name), so duplicate and missing numbers are corrected. One batch,
-- cursor-free: the old numbers are first moved below zero (order kept), then each task in turn, in that order,
-- gets the next number of its phase.
CREATE PROCEDURE SP_CORRECTTASKSORT
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @task_id uniqueidentifier
    DECLARE @phase_id uniqueidentifier
    DECLARE @next int

    UPDATE project_task SET sort_order = ISNULL(sort_order, 0) - 1000000

    WHILE ((SELECT COUNT(*) FROM project_task WHERE sort_order < 0) <> 0)
    BEGIN
        SELECT TOP 1 @task_id = project_task_id, @phase_id = phase_id
        FROM project_task
        WHERE sort_order < 0
        ORDER BY phase_id, sort_order, task, project_task_id

        IF @phase_id IS NULL
            SELECT @next = COUNT(*) + 1 FROM project_task WHERE phase_id IS NULL AND sort_order > 0
        ELSE
            SELECT @next = COUNT(*) + 1 FROM project_task WHERE phase_id = @phase_id AND sort_order > 0

        UPDATE project_task SET sort_order = @next WHERE project_task_id = @task_id
    END
END
