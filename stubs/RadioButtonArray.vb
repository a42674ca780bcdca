' Stand-in for Microsoft.VisualBasic.Compatibility.VB6.RadioButtonArray (the VB6 compatibility
' library is not to be had here): holds the radio buttons of a control array by their index.
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace Global.Microsoft.VisualBasic.Compatibility.VB6
    Public Class RadioButtonArray
        Inherits Component
        Implements ISupportInitialize

        Private ReadOnly mButtons As New Dictionary(Of Short, RadioButton)
        Private mInitializing As Boolean

        Public Sub New(ByVal Container As IContainer)
            Container.Add(Me)
        End Sub

        Public Sub SetIndex(ByVal o As RadioButton, ByVal Index As Short)
            mButtons(Index) = o
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Short) As RadioButton
            Get
                Return mButtons(Index)
            End Get
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            mInitializing = True
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            mInitializing = False
        End Sub
    End Class
End Namespace
