-- SP_INVOICE_SORT_ORDER.sql: creates SETINVSORT, which the converter runs once (update 248).
-- SETINVSORT numbers the lines of every invoice 1, 2, 3 ... in invoice_lineitems.sort_order, in the order of
-- their phases (project_phase.sort_order, then phase name); lines without an invoice are numbered per project.
-- One batch, cursor-free: a WHILE loop takes the next unnumbered line and gives it the next number of its group.
CREATE PROCEDURE SETINVSORT
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @line_id uniqueidentifier
    DECLARE @invoice_id uniqueidentifier
    DECLARE @project_id uniqueidentifier
    DECLARE @next int

    UPDATE invoice_lineitems SET sort_order = NULL

    WHILE ((SELECT COUNT(*) FROM invoice_lineitems WHERE sort_order IS NULL) <> 0)
    BEGIN
        SELECT TOP 1 @line_id = IL.invoice_lineitem_id, @invoice_id = IL.invoice_id, @project_id = IL.project_id
        FROM invoice_lineitems IL LEFT OUTER JOIN project_phase PP ON IL.project_phase_id = PP.project_phase_id
        WHERE IL.sort_order IS NULL
        ORDER BY IL.invoice_id, IL.project_id, ISNULL(PP.sort_order, 0), PP.phase_name, IL.invoice_lineitem_id

        IF @invoice_id IS NULL
            SELECT @next = ISNULL(MAX(sort_order), 0) + 1 FROM invoice_lineitems
            WHERE invoice_id IS NULL AND project_id = @project_id AND sort_order IS NOT NULL
        ELSE
            SELECT @next = ISNULL(MAX(sort_order), 0) + 1 FROM invoice_lineitems
            WHERE invoice_id = @invoice_id AND sort_order IS NOT NULL

        UPDATE invoice_lineitems SET sort_order = @next WHERE invoice_lineitem_id = @line_id
    END
END
