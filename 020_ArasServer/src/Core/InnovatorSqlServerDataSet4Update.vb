' Attaches a SqlCommandBuilder to the adapter that the base update data set receives, so the
' adapter can have insert, update and delete commands generated from its select command. The
' adapter must be a SqlDataAdapter or the cast in the constructor throws.
#If MSSQL Then
Imports System
Imports System.Data.Common
Imports System.Data.SqlClient

Namespace Aras.Server.Core
    Public Class InnovatorSqlServerDataSet4Update
        Inherits InnovatorDataSet4Update

#Region "Member Variables"

        Protected InnDataBuilder As SqlCommandBuilder

#End Region

#Region "Constructor & Destructor"

        Public Sub New(ByVal dataSet As System.Data.DataSet, ByVal dataAdapter As DbDataAdapter)
            MyBase.New(dataSet, dataAdapter)
            Me.InnDataBuilder = New SqlCommandBuilder(CType(dataAdapter, SqlDataAdapter))
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' The base class is disposed first, then the builder, which is cleared so repeated
            ' calls do nothing.
            MyBase.Dispose(disposing)

            If disposing Then
                If Me.InnDataBuilder IsNot Nothing Then
                    Me.InnDataBuilder.Dispose()
                    Me.InnDataBuilder = Nothing
                End If
            End If
        End Sub

#End Region

    End Class
End Namespace
#End If
