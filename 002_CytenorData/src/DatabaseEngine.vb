''' <summary>
''' Picks the provider, dialect and byte literal form that the data layer uses.
''' </summary>
Public Enum DatabaseEngine
    MSSQL = 1
    Oracle = 2
End Enum
