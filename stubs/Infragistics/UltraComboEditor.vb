' Stand-in for the Infragistics Windows Forms combo editor (Infragistics.Win.UltraWinEditors.UltraComboEditor): a drop-down list on ComboBox.
Namespace Infragistics.Win.UltraWinEditors

    ''' <summary>
    ''' A drop-down list whose entries come from its ValueList; Value is the selected entry's data
    ''' value as added. Text set before a matching entry exists is kept and selected once that entry
    ''' is added. Between BeginInit and EndInit the list is not refilled.
    ''' </summary>
    Public Class UltraComboEditor
        Inherits ComboBox
        Implements System.ComponentModel.ISupportInitialize

        Private mintInitDepth As Integer
        Private mstrWantedText As String

        Public ReadOnly Property ValueList As New ValueList

        Public Sub New()
            DropDownStyle = ComboBoxStyle.DropDownList
            AddHandler ValueList.ValueListItems.Changed, AddressOf ValueListChanged
        End Sub

        ''' <summary>The selected entry's data value, or Nothing when nothing is selected.</summary>
        Public ReadOnly Property Value As Object
            Get
                Dim lzItem As ValueListItem = TryCast(SelectedItem, ValueListItem)
                If lzItem Is Nothing Then Return Nothing
                Return lzItem.DataValue
            End Get
        End Property

        Public Overrides Property Text As String
            Get
                Return MyBase.Text
            End Get
            Set(ByVal rstrValue As String)
                mstrWantedText = rstrValue
                SelectWantedText()
            End Set
        End Property

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
            mintInitDepth += 1
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
            mintInitDepth = Math.Max(0, mintInitDepth - 1)
            If mintInitDepth = 0 Then Refill()
        End Sub

        Protected Overrides Sub OnSelectedIndexChanged(ByVal e As EventArgs)
            If SelectedIndex >= 0 Then mstrWantedText = Nothing
            MyBase.OnSelectedIndexChanged(e)
        End Sub

        Private Sub ValueListChanged(ByVal sender As Object, ByVal e As EventArgs)
            If mintInitDepth = 0 Then Refill()
        End Sub

        ''' <summary>Rebuilds the entries from the ValueList, keeping the selected entry.</summary>
        Private Sub Refill()
            Dim lzSelected As Object = SelectedItem
            BeginUpdate()
            Items.Clear()
            For Each lzItem As ValueListItem In ValueList.SortedItems()
                Items.Add(lzItem)
            Next
            EndUpdate()
            If lzSelected IsNot Nothing Then
                SelectedItem = lzSelected
            Else
                SelectWantedText()
            End If
        End Sub

        Private Sub SelectWantedText()
            If mstrWantedText Is Nothing Then Return
            For liIndex As Integer = 0 To Items.Count - 1
                If DirectCast(Items(liIndex), ValueListItem).DisplayText = mstrWantedText Then
                    SelectedIndex = liIndex
                    Return
                End If
            Next
        End Sub

    End Class

End Namespace
