' Stand-in for Microsoft.VisualBasic.Compatibility.dll (VB6.RadioButtonArray): a VB6-style control array of RadioButtons.
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Class RadioButtonArray
        Inherits Component
        Implements ISupportInitialize

        Private mItems As New Dictionary(Of Short, RadioButton)

        ''' <summary>
        ''' Raised for every member's CheckedChanged, with that RadioButton as sender.
        ''' </summary>
        Public Event CheckedChanged As EventHandler

        Public Sub New(ByVal Container As IContainer)
            MyBase.New()
            If Container IsNot Nothing Then Container.Add(Me)
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Short) As RadioButton
            Get
                Return mItems(Index)
            End Get
        End Property

        Public Sub SetIndex(ByVal o As RadioButton, ByVal Index As Short)
            Dim old As Short
            If TryGetIndex(o, old) Then
                mItems.Remove(old)
            Else
                AddHandler o.CheckedChanged, AddressOf Item_CheckedChanged
            End If
            If mItems.ContainsKey(Index) AndAlso mItems(Index) IsNot o Then
                RemoveHandler mItems(Index).CheckedChanged, AddressOf Item_CheckedChanged
            End If
            mItems(Index) = o
        End Sub

        Public Function GetIndex(ByVal o As RadioButton) As Short
            Dim Index As Short
            If Not TryGetIndex(o, Index) Then
                Throw New ArgumentException("The RadioButton is not in this array.")
            End If
            Return Index
        End Function

        Private Function TryGetIndex(ByVal o As RadioButton, ByRef Index As Short) As Boolean
            For Each kv As KeyValuePair(Of Short, RadioButton) In mItems
                If kv.Value Is o Then
                    Index = kv.Key
                    Return True
                End If
            Next
            Return False
        End Function

        Private Sub Item_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
            RaiseEvent CheckedChanged(sender, e)
        End Sub

        ' Members are wired up as SetIndex adds them, so initialisation needs no extra step.
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

    End Class

End Namespace
