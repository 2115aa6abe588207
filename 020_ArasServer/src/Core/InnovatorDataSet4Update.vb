' Pairs a data set with its adapter so changes made through the wrapper can be saved back.
Imports System.Data.Common
Namespace Aras.Server.Core
''' <summary>Encapsulates DataSet and DataAdapter with Update method</summary>
Public Class InnovatorDataSet4Update : Inherits InnovatorDataSet
	Protected InnDataAdapter As DataAdapter

	Public Sub New(ByVal dataset As DataSet, ByVal dataAdapter As DbDataAdapter)
		MyBase.New(dataset)
		Me.InnDataAdapter = dataAdapter
	End Sub

	Public Overloads Sub Update()
		' The adapter given at construction writes the base's InnDataSet changes back.
		InnDataAdapter.Update(InnDataSet)
	End Sub
End Class
End Namespace
