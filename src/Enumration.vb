''' <summary>
''' Enumerates form modes, field data-type categories and database kinds; DBType.Unknow equals zero.
''' </summary>
Public Enum FormMode
    AddNew
    Update
    Delete
    Browse
    Print
    Init
End Enum

Public Enum FitsDataType
    Text
    Numeric
    DateTime
    Unknown
End Enum
Public Enum DBType
    Unknow = 0
    MSSQL
    Access
    Postgres
    SQLite
    Oracle
End Enum
