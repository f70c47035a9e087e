-- Starting rows the jobs need (plain T-SQL INSERTs).

-- == core (data layer) ==

-- == budget (rules) ==

-- == panels (product lines) ==

-- == users & menus ==

-- == main menus ==

-- == sub menus ==
