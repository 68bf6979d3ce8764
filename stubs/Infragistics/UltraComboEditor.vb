' Stand-in for the Infragistics Windows Forms combo editor (Infragistics.Win.UltraWinEditors.UltraComboEditor): a drop-down list on ComboBox.
Namespace Infragistics.Win.UltraWinEditors

    ''' <summary>
    ''' A drop-down list whose entries come from its ValueList; Value is the selected entry's data
    ''' value as added. Between BeginInit and EndInit the list is not refilled.
    ''' </summary>
    Public Class UltraComboEditor
        Inherits ComboBox
        Implements System.ComponentModel.ISupportInitialize

        Private mintInitDepth As Integer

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

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
            mintInitDepth += 1
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
            mintInitDepth = Math.Max(0, mintInitDepth - 1)
            If mintInitDepth = 0 Then Refill()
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
            If lzSelected IsNot Nothing Then SelectedItem = lzSelected
        End Sub

    End Class

End Namespace
