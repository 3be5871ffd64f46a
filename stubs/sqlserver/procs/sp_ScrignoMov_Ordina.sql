-- 012 GoPlusService (Scrigno): orders the staged movements of hotel @JHotel. In its plainest form
-- there is nothing to do: the movements stay in file order, RigaMov being the line of the file.
SELECT 0 AS "@RETURN_VALUE";
