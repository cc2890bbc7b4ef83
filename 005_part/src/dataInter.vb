' Declares what a data back end offers: connecting from a string, a config or current settings,
' querying into a DataTable, and running commands with an optional row count and parameters.
Imports System.Data.SqlClient

Public Interface dataInter
    ''' <summary>
    ''' Callback that fills a command's parameters before the command runs.
    ''' </summary>
    Delegate Sub fillDataParameters(ByRef parameters As IDataParameterCollection)
    Function connect(ByRef connectionString As String) As Boolean
    Function connect(ByRef config As configParser) As Boolean
    Function connect() As Boolean
    Function query(ByRef cmd As String, ByRef dataTable As DataTable) As Boolean
    Function execute(ByRef cmd As String, ByRef affectedRow As Integer) As Boolean
    Function execute(ByRef cmd As String) As Boolean
    Function execute(ByRef cmd As String, ByRef affectedRow As Integer, ByRef fillDataparameters As fillDataParameters) As Boolean
    Function execute(ByRef cmd As String, ByRef filldataparameters As fillDataParameters) As Boolean
    Function available() As Boolean
    Sub reset()
End Interface
