-- SP_SETTASKSORT.sql: creates SETTASKSORT, which the converter runs once (update 274).
-- SETTASKSORT gives every task without a place in its phase (project_task.sort_order NULL or 0) the next number
-- after the highest one of its phase, taking those tasks by phase, then task name. Tasks already placed keep
-- their number. One batch, cursor-free.
CREATE PROCEDURE SETTASKSORT
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @task_id uniqueidentifier
    DECLARE @phase_id uniqueidentifier
    DECLARE @next int

    WHILE ((SELECT COUNT(*) FROM project_task WHERE ISNULL(sort_order, 0) = 0) <> 0)
    BEGIN
        SELECT TOP 1 @task_id = project_task_id, @phase_id = phase_id
        FROM project_task
        WHERE ISNULL(sort_order, 0) = 0
        ORDER BY phase_id, task, project_task_id

        IF @phase_id IS NULL
            SELECT @next = ISNULL(MAX(sort_order), 0) + 1 FROM project_task WHERE phase_id IS NULL
        ELSE
            SELECT @next = ISNULL(MAX(sort_order), 0) + 1 FROM project_task WHERE phase_id = @phase_id

        IF @next < 1
            SET @next = 1

        UPDATE project_task SET sort_order = @next WHERE project_task_id = @task_id
    END
END
