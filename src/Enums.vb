''' <summary>
''' Lists the selectable data providers and the formats that query results can take.
''' </summary>
Public Enum DataProviderType
    Sql
    OleDb
    Informix
    Odbc

End Enum


Public Enum ReturnType
    DataSetType
    DataReaderType
    XmlDocumentType
    StringType

End Enum
