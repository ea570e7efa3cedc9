' Carries the position of a search match, set once by the constructor and read through Index.
Imports System.ComponentModel
Imports Framework.Interfaces

Namespace Controls

	Public Class ItemFoundEventArgs

		Public Sub New(ByVal index As Integer)
			MyBase.New()
			_index = index
		End Sub

		Public ReadOnly Property Index() As Integer
			Get
				Return _index
			End Get
		End Property
		Dim _index As Integer

	End Class

End Namespace
