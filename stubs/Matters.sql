-- Stand-in for the practice database's matters, which belong to the practice system and not to
-- SelneTra: the matters table, with no rows, and the search that the matter search stand-in
-- (MatSearch.vb) runs. Install it before src/SelneTra.sql.

CREATE TABLE Matters (
    CODE NVARCHAR(50) PRIMARY KEY,
    Name NVARCHAR(200) NOT NULL,
    DESCRIPTION NVARCHAR(1000) NOT NULL
);
GO

-- Matters whose code, name or description holds @SEARCH; an empty @SEARCH gives them all.
CREATE PROCEDURE ky_NETSearchMatters
    @SEARCH NVARCHAR(200)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT CODE, Name, DESCRIPTION
    FROM Matters
    WHERE CODE LIKE '%' + @SEARCH + '%' OR Name LIKE '%' + @SEARCH + '%' OR DESCRIPTION LIKE '%' + @SEARCH + '%'
    ORDER BY CODE;
END
GO
