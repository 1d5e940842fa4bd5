' Thin wrappers over MXODBCServer. Each function creates a new server object, forwards its
' arguments unchanged to the matching svrMXODBC_ call, returns that call's Boolean result and
' drops the reference. Results come back through ByRef arguments: a DataSet, an error text or an
' ID string. No state is kept between calls, so each call stands alone.
Imports RENVATEC.Tasks.RENVATECTasks
Imports MXODBCServer

Namespace Global.RENVATEC.Tasks
Module mod_RENVATEC_LocalGeneric
#Region "LOCAL GENERICS"
    Public Function RENVATECLocalGeneric_ListAll(ByVal sConnect As String, ByVal sQry As String, ByVal sTableName As String, ByRef ds As DataSet, ByRef sError As String) As Boolean
        Dim tSvr As New MXODBCServer.MXODBCServer
        RENVATECLocalGeneric_ListAll = tSvr.svrMXODBC_ListAll(sConnect, sQry, sTableName, ds, sError)
        ' Setting tSvr to Nothing only clears the local reference; it does not dispose the object.
        tSvr = Nothing
    End Function
    'Add ability to more easily set MaxRecords (supports batch processing)
    Public Function RENVATECLocalGeneric_ListAllWithMaxRecords(ByVal sConnect As String, ByVal sQry As String, ByVal sTableName As String, ByVal iStartRecord As Integer, ByVal iMaxRecords As Integer, ByRef ds As DataSet, ByRef sError As String) As Boolean
        Dim tSvr As New MXODBCServer.MXODBCServer
        ' iStartRecord and iMaxRecords are passed straight through; the server call decides how
        ' they bound the rows returned.
        RENVATECLocalGeneric_ListAllWithMaxRecords = tSvr.svrMXODBC_ListAllWithMaxRecords(sConnect, sQry, sTableName, iStartRecord, iMaxRecords, ds, sError)
        tSvr = Nothing
    End Function

    Public Function RENVATECLocalGeneric_Execute(ByVal sConnect As String, ByVal sQry As String, ByRef sError As String) As Boolean
        Dim tSvr As New MXODBCServer.MXODBCServer
        RENVATECLocalGeneric_Execute = tSvr.svrMXODBC_Execute(sConnect, sQry, sError)
        tSvr = Nothing
    End Function
    ''' <summary>
    ''' ds is ByVal, but DataSet is a reference type, so changes made to its tables or rows are
    ''' still visible to the caller.
    ''' </summary>
    Public Function RENVATECLocalGeneric_Update(ByVal sConnect As String, ByVal sQry As String, ByVal sTableName As String, ByVal ds As DataSet, ByRef sError As String) As Boolean
        Dim tSvr As New MXODBCServer.MXODBCServer
        RENVATECLocalGeneric_Update = tSvr.svrMXODBC_Update(sConnect, sQry, sTableName, ds, sError)
        tSvr = Nothing
    End Function
    ''' <summary>
    ''' sID is ByRef, so the server call can hand an identifier back through it.
    ''' </summary>
    Public Function RENVATECLocalGeneric_Insert(ByVal sConnect As String, ByVal sQry As String, ByRef sID As String, ByRef sError As String) As Boolean
        Dim tSvr As New MXODBCServer.MXODBCServer
        RENVATECLocalGeneric_Insert = tSvr.svrMXODBC_Insert(sConnect, sQry, sID, sError)
        tSvr = Nothing
    End Function

    Public Function SelectLocalDataSetMulti(ByVal sConnect As String, ByVal saSelect() As String, ByVal saTableName() As String, ByVal iRowCount As Integer, ByRef ds As DataSet, ByRef sError As String) As Boolean
        Dim tSvr As New MXODBCServer.MXODBCServer
        ' Both arrays and iRowCount are forwarded unchanged; svrMXODBC_SelectDataSetMulti decides
        ' how queries and table names pair up.
        SelectLocalDataSetMulti = tSvr.svrMXODBC_SelectDataSetMulti(sConnect, saSelect, saTableName, iRowCount, ds, sError)
        tSvr = Nothing
    End Function
#End Region
End Module
End Namespace
