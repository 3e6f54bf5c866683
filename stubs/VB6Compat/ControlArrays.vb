' Stand-in for the control arrays of Microsoft.VisualBasic.Compatibility.VB6 (the VB6
' compatibility library, which is not on this machine), written for this project. Only what the
' program calls: the designers create the arrays with their form's IContainer, wrap the setup in
' ISupportInitialize.BeginInit/EndInit and put each control at its index with SetIndex;
' MissionControl reads Count() and Item(i).Checked. No control-array events are handled anywhere.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace Microsoft.VisualBasic.Compatibility.VB6

    ''' <summary>Controls of one type kept by index, as a VB6 control array.</summary>
    Public MustInherit Class BaseControlArray(Of T As Component)
        Inherits Component
        Implements ISupportInitialize

        Private ReadOnly _items As New SortedDictionary(Of Short, T)

        Protected Sub New()
        End Sub

        Protected Sub New(ByVal container As IContainer)
            If container IsNot Nothing Then container.Add(Me)
        End Sub

        ''' <summary>Puts the control at the index (replacing what was there).</summary>
        Public Sub SetIndex(ByVal o As T, ByVal Index As Short)
            _items(Index) = o
        End Sub

        ''' <summary>The control at the index; an error if there is none.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Short) As T
            Get
                Dim o As T = Nothing
                If Not _items.TryGetValue(Index, o) Then
                    Throw New ArgumentOutOfRangeException(NameOf(Index), Index, "No control at this index of the control array.")
                End If
                Return o
            End Get
        End Property

        ''' <summary>Number of controls in the array.</summary>
        Public Function Count() As Short
            Return CShort(_items.Count)
        End Function

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class RadioButtonArray
        Inherits BaseControlArray(Of RadioButton)

        Public Sub New()
        End Sub

        Public Sub New(ByVal Container As IContainer)
            MyBase.New(Container)
        End Sub
    End Class

    Public Class ToolStripMenuItemArray
        Inherits BaseControlArray(Of ToolStripMenuItem)

        Public Sub New()
        End Sub

        Public Sub New(ByVal Container As IContainer)
            MyBase.New(Container)
        End Sub
    End Class

End Namespace
