Namespace RKVBase
''' <summary>
''' Access to the drawings and to the facility database. Only the transaction is used by the
''' export; the database members serve the private database code in DrareLin, which nothing
''' calls.
''' </summary>
Public Class RKVConfigDb

    ''' <summary>
    ''' The database kinds the SQL statements are written for.
    ''' </summary>
    Public Enum DBType
        DBMSSQL
    End Enum

    ''' <summary>
    ''' The kind of the facility database. The statements in DrareLin are SQL Server scripts.
    ''' </summary>
    Public Shared pCurDbType As DBType = DBType.DBMSSQL

    ''' <summary>
    ''' Every statement run by RunNonQuery, one per line, in the order run. exportGeom writes it
    ''' to a .sql file when My.Settings.ExportSQLFile is set.
    ''' </summary>
    Public Shared ReadOnly AllSQLCmdStBld As New System.Text.StringBuilder

    ''' <summary>
    ''' OLE DB connection string of the facility database; empty when there is none.
    ''' </summary>
    Public Shared ConnectionString As String = ""

    Private Shared pDbConn As System.Data.OleDb.OleDbConnection = Nothing

    ''' <summary>
    ''' The transaction to read an xref's objects with. No xref objects are collected here, so
    ''' every result object lives in the active drawing: this starts a transaction on the active
    ''' document's database. It allows ForWrite opens and stays open; the callers never dispose
    ''' it, and the stand-in's transactions hold nothing that would need it.
    ''' </summary>
    Public Shared Function GetXrefTrAct(ByVal XRefDwgName As String, ByVal XRefHandle As String) As Teigha.DatabaseServices.Transaction
        Dim ReturnValue As Teigha.DatabaseServices.Transaction = Nothing
        Try
            Dim doc As Bricscad.ApplicationServices.Document = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            ReturnValue = doc.TransactionManager.StartTransaction()
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Keine Transaktion für XRef '" & XRefDwgName & "' (" & XRefHandle & ")", "TORTERIO.RKVBase.RKVConfigDb.GetXrefTrAct", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' The shared connection to the facility database, made from ConnectionString on first use.
    ''' It is not opened here.
    ''' </summary>
    Public Shared ReadOnly Property getDbConn As System.Data.OleDb.OleDbConnection
        Get
            If pDbConn Is Nothing Then pDbConn = New System.Data.OleDb.OleDbConnection(ConnectionString)
            Return pDbConn
        End Get
    End Property

    ''' <summary>
    ''' Runs a query and returns its rows. On an error the table is empty; the error is reported
    ''' when ShowErrors is set.
    ''' </summary>
    Public Shared Function RunQuery(ByVal SQLString As String, ByVal ShowErrors As Boolean) As System.Data.DataTable
        Dim ReturnValue As New System.Data.DataTable
        Try
            Dim conn As System.Data.OleDb.OleDbConnection = getDbConn
            If conn.State <> System.Data.ConnectionState.Open Then conn.Open()
            Using cmd As New System.Data.OleDb.OleDbCommand(SQLString, conn)
                Using adapter As New System.Data.OleDb.OleDbDataAdapter(cmd)
                    adapter.Fill(ReturnValue)
                End Using
            End Using
        Catch ex As Exception
            If ShowErrors Then TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Datenbankabfrage: " & SQLString, "TORTERIO.RKVBase.RKVConfigDb.RunQuery", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Runs a statement that returns no rows. The statement is recorded in AllSQLCmdStBld before
    ''' it runs, so the SQL file holds it even when it fails here. The error is reported when
    ''' ShowErrors is set.
    ''' </summary>
    Public Shared Sub RunNonQuery(ByVal SQLString As String, ByVal ShowErrors As Boolean)
        Try
            AllSQLCmdStBld.Append(SQLString & vbCrLf)
            Dim conn As System.Data.OleDb.OleDbConnection = getDbConn
            If conn.State <> System.Data.ConnectionState.Open Then conn.Open()
            Using cmd As New System.Data.OleDb.OleDbCommand(SQLString, conn)
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            If ShowErrors Then TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Datenbankbefehl: " & SQLString, "TORTERIO.RKVBase.RKVConfigDb.RunNonQuery", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
        End Try
    End Sub

End Class
End Namespace
