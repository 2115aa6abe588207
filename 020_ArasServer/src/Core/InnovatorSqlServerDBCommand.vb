' Wraps a SqlCommand built by the SQL Server database object and runs it either as a query whose
' rows fill a DataSet or as a non-query that returns the affected-row count. Both paths first copy
' the base class's parameters onto the SqlCommand, so parameters set on the base object take
' effect only when the command executes. Compiled only when the MSSQL symbol is defined.
#If MSSQL Then
Imports System
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient

Namespace Aras.Server.Core
    Friend Class InnovatorSQLServerDBCommand
        Inherits InnovatorDBCommand

#Region "Member Variables"

        Private sqlCmd As SqlCommand

#End Region 'Member Variables

#Region "Properties"

        Friend ReadOnly Property SqlCommand() As SqlCommand
            Get
                Return sqlCmd
            End Get
        End Property

#End Region 'Properties

#Region "Constructors & Destructor"

        Friend Sub New(ByVal cmdText As String, ByVal dbConnection As InnovatorSQLServerDatabase)
            ' The database object creates the command, so connection settings come from it, and
            ' the text is always run as plain SQL text.
            Me.sqlCmd = dbConnection.CreateSqlCommand(cmdText, CommandType.Text)
        End Sub

#End Region 'Constructors & Destructor

#Region "Methods"

        Friend Overrides Function ExecuteReader() As InnovatorDataSet
            ' Passing 0 and 0 passes the > -1 check, so the paged Fill runs with startRecord 0 and
            ' maxRecords 0, which ADO.NET treats as all rows from the first.
            Return New InnovatorDataSet(Me.ExecuteReaderNative(0, 0))
        End Function

        Friend Sub Prepare()
            If sqlCmd IsNot Nothing Then
                sqlCmd.Prepare()
            End If
        End Sub

        Friend Function ExecuteReaderNative(ByVal startRecord As Integer, ByVal maxRecords As Integer) As DataSet

            Me.PrepareParameters()

            Using oDataAdapter As SqlDataAdapter = New SqlDataAdapter(Me.sqlCmd)
                Dim result As DataSet = Nothing
                Dim ds As DataSet = Nothing

                Try
                    ds = InnovatorSQLServerDatabase.CreateDataSet()
                    If startRecord > -1 AndAlso maxRecords > -1 Then
                        ' Paged fill into a table under a fixed name; the name only labels the
                        ' table inside the DataSet.
                        oDataAdapter.Fill(ds, startRecord, maxRecords, "unexisting_table_name")
                    Else
                        ' Any negative start or maximum turns paging off, so (-1, 10) fills every
                        ' row.
                        oDataAdapter.Fill(ds)
                    End If

                    result = ds
                    ' Clearing ds after handing it to result means the Finally block disposes the
                    ' DataSet only when Fill throws; on success the caller owns it.
                    ds = Nothing
                Finally
                    If ds IsNot Nothing Then
                        ds.Dispose()
                    End If
                End Try

                Return result
            End Using
        End Function

        Friend Overrides Function ExecuteUpdater() As Integer
            Me.PrepareParameters()
            Return Me.sqlCmd.ExecuteNonQuery()
        End Function

        Private Sub PrepareParameters()
            If Me.Parameters IsNot Nothing AndAlso Me.Parameters.Count > 0 Then
                ' Clearing first stops repeated executions from piling up duplicate parameters;
                ' with no base parameters, whatever the SqlCommand already holds is left as is.
                Me.sqlCmd.Parameters.Clear()
                Dim i As Integer
                For i = 0 To Me.Parameters.Count - 1
                    Dim abstractParameter As InnovatorDBCommandParameter = Me.Parameters(i)
                    Dim parameterValue As Object = abstractParameter.Value
                    If parameterValue Is Nothing Then
                        ' A parameter whose Value is Nothing is not sent by ADO.NET, so
                        ' DBNull.Value is needed to pass SQL NULL.
                        parameterValue = DBNull.Value
                    End If
                    If abstractParameter.DataType = InnovatorDataType.undefined Then
                        ' An undefined type lets the provider infer the SQL type from the value.
                        sqlCmd.Parameters.AddWithValue(abstractParameter.Name, parameterValue)
                    Else
                        Dim dbTypeSize As Integer = InnovatorSQLServerDatabase.GetSqlDBTypeSize(abstractParameter.DataType)
                        ' A size of -1 means the mapped type takes no explicit size.
                        If dbTypeSize > -1 Then
                            sqlCmd.Parameters.Add(abstractParameter.Name, InnovatorSQLServerDatabase.GetSqlDBType(abstractParameter.DataType), dbTypeSize).Value = parameterValue
                        Else
                            sqlCmd.Parameters.Add(abstractParameter.Name, InnovatorSQLServerDatabase.GetSqlDBType(abstractParameter.DataType)).Value = parameterValue
                        End If
                    End If
                Next
            End If
        End Sub

        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Me.sqlCmd IsNot Nothing Then
                    Me.sqlCmd.Dispose()
                    ' Clearing the field makes a second Dispose call a no-op.
                    Me.sqlCmd = Nothing
                End If
            End If
        End Sub

#End Region 'Methods

    End Class
End Namespace
#End If
