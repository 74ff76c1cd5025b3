-- Functions used by inline SQL of the library and by later scripts.

-- Splits a list (e.g. '12,15') on the separator; one row per non-empty item, column param.
CREATE FUNCTION ufnMVParam(@List NVARCHAR(MAX), @Sep NVARCHAR(1)) RETURNS TABLE AS
RETURN (WITH RECURSIVE mvp_split(mvp_item, mvp_rest) AS (
            SELECT '', @List || @Sep
            UNION ALL
            SELECT substr(mvp_rest, 1, instr(mvp_rest, @Sep) - 1), substr(mvp_rest, instr(mvp_rest, @Sep) + 1)
            FROM mvp_split WHERE mvp_rest <> '')
        SELECT trim(mvp_item) AS param FROM mvp_split WHERE trim(mvp_item) <> '')
GO
