Imports QueryDesigner
Namespace Global.IxviVik

    ''' <summary>
    ''' Represents the type of SQL query command.
    ''' </summary>
    Friend Enum QueryCommandType

        ''' <summary>
        ''' No command chosen, or a statement the designer does not recognise.
        ''' </summary>
        Unknown = -1

        ''' <summary>
        ''' A ''SELECT'' SQL query command that retrieves fields from a database table or tables.
        ''' </summary>
        SelectCommand = 0

        ''' <summary>
        ''' An ''UPDATE'' SQL query command that updates already existing data from a table in the database.
        ''' </summary>
        UpdateCommand = 1

        ''' <summary>
        ''' A ''DELETE'' SQL query command that removes an existing record or records from a table.
        ''' </summary>
        DeleteCommand = 2

    End Enum

    ''' <summary>
    ''' Represents the SQL join type.
    ''' </summary>
    Friend Enum QueryJoinType


        ''' <summary>
        ''' An SQL Inner Join.
        ''' </summary>
        InnerJoin = 0


        ''' <summary>
        ''' An SQL left join.
        ''' </summary>
        LeftJoin = 1


        ''' <summary>
        ''' An SQL right join.
        ''' </summary>
        RightJoin = 2

    End Enum

    ''' <summary>
    ''' Represents the Order By SQL sort direction.
    ''' </summary>
    Friend Enum SortDirection


        ''' <summary>
        ''' Do not apply any sort direction.
        ''' </summary>
        None = 0

        ''' <summary>
        ''' Sort direction ascending (1-9 or A-Z).
        ''' </summary>
        Ascending = 1

        ''' <summary>
        ''' Sort direction descending (9-1 or Z-A).
        ''' </summary>
        Descending = 2
    End Enum

End Namespace
