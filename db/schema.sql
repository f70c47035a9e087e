-- Schema of the program's database (plain T-SQL, as SQL Server takes it).
-- The SQL Server stand-in (stubs/SqlServer) loads it into a fresh database at start.

-- == core (data layer) ==

-- == budget (rules) ==

-- == panels (product lines) ==

-- == attachments ==

-- == users & menus ==
