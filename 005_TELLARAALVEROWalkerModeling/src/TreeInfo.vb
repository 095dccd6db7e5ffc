' Holds a table name, taken from a DBtable member, together with a column name.
Imports System.Data.OleDb

Public Class TreeInfo
    Public Enum DBtable
        GeneralINFO
        Scenarios
        ScenariosINFO
    End Enum
    Public m_columnName As String
    Public m_tableName As String

    Public Sub New(ByVal table As DBtable, ByVal columnName As String)
        ' The enum member's name, such as "Scenarios", becomes the table name string.
        m_tableName = table.ToString
        m_columnName = columnName
    End Sub
End Class
