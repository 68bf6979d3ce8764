' Stand-in for the Infragistics Windows Forms base library (Infragistics.Win): appearances, value lists, UI elements and editors, as a small working replacement.
Namespace Infragistics.Win

#Region " Enums "

    Public Enum UIElementBorderStyle
        Solid
        Dotted
    End Enum

    Public Enum DefaultableBoolean
        [Default]
        [True]
        [False]
    End Enum

    Public Enum GradientStyle
        ForwardDiagonal
        Elliptical
    End Enum

    Public Enum GradientAlignment
        Element
    End Enum

    Public Enum TextTrimming
        EllipsisCharacter
    End Enum

    Public Enum Alpha
        Transparent
    End Enum

    Public Enum HeaderStyle
        WindowsXPCommand
    End Enum

    Public Enum ValueListSortStyle
        None
        Ascending
    End Enum

#End Region

#Region " Appearance "

    Public Class FontData
        Public Property BoldAsString As String
        Public Property Name As String
        Public Property SizeInPoints As Single
    End Class

    ''' <summary>
    ''' Colours and style settings for one part of a control. A colour change or reset raises Changed,
    ''' so the control that draws this appearance repaints.
    ''' </summary>
    Public Class Appearance

        Private mzBackColor As Color
        Private mzBackColor2 As Color
        Private mzForeColor As Color

        Friend Event Changed As EventHandler

        Public Property BorderColor As Color
        Public Property BackGradientStyle As GradientStyle
        Public Property BackGradientAlignment As GradientAlignment
        Public Property TextTrimming As TextTrimming
        Public Property ThemedElementAlpha As Alpha
        Public ReadOnly Property FontData As New FontData

        Public Property BackColor As Color
            Get
                Return mzBackColor
            End Get
            Set(ByVal rzValue As Color)
                mzBackColor = rzValue
                RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property BackColor2 As Color
            Get
                Return mzBackColor2
            End Get
            Set(ByVal rzValue As Color)
                mzBackColor2 = rzValue
                RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property ForeColor As Color
            Get
                Return mzForeColor
            End Get
            Set(ByVal rzValue As Color)
                mzForeColor = rzValue
                RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property

        ''' <summary>Clears every colour back to the default.</summary>
        Public Sub Reset()
            mzBackColor = Color.Empty
            mzBackColor2 = Color.Empty
            BorderColor = Color.Empty
            ForeColor = Color.Empty
        End Sub

        Public Sub ResetBackColor()
            BackColor = Color.Empty
        End Sub

        Public Sub ResetBackColor2()
            BackColor2 = Color.Empty
        End Sub

    End Class

#End Region

#Region " Value lists "

    Public Class ValueListItem

        Public ReadOnly Property DataValue As Object
        Public ReadOnly Property DisplayText As String

        Friend Sub New(ByVal rzDataValue As Object, ByVal rstrDisplayText As String)
            DataValue = rzDataValue
            DisplayText = If(rstrDisplayText, Convert.ToString(rzDataValue))
        End Sub

        Public Overrides Function ToString() As String
            Return DisplayText
        End Function

    End Class

    ''' <summary>The entries of a value list, in the order added. Adding one raises Changed.</summary>
    Public Class ValueListItemsCollection

        Private ReadOnly mzItems As New List(Of ValueListItem)

        Friend Event Changed As EventHandler

        ''' <summary>Without a display text, the entry shows its data value as text.</summary>
        Public Function Add(ByVal rzDataValue As Object, Optional ByVal rstrDisplayText As String = Nothing) As ValueListItem
            Dim lzItem As New ValueListItem(rzDataValue, rstrDisplayText)
            mzItems.Add(lzItem)
            RaiseEvent Changed(Me, EventArgs.Empty)
            Return lzItem
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return mzItems.Count
            End Get
        End Property

        Friend ReadOnly Property Items As List(Of ValueListItem)
            Get
                Return mzItems
            End Get
        End Property

    End Class

    ''' <summary>A named list of entries offered by a drop-down.</summary>
    Public Class ValueList

        Public ReadOnly Property ValueListItems As New ValueListItemsCollection
        Public Property SortStyle As ValueListSortStyle
        Public Property MaxDropDownItems As Integer = 8

        ''' <summary>The entries as they should be shown: by display text when SortStyle is Ascending.</summary>
        Friend Function SortedItems() As List(Of ValueListItem)
            Dim lzItems As New List(Of ValueListItem)(ValueListItems.Items)
            If SortStyle = ValueListSortStyle.Ascending Then
                lzItems.Sort(Function(rzA, rzB) String.Compare(rzA.DisplayText, rzB.DisplayText, StringComparison.CurrentCultureIgnoreCase))
            End If
            Return lzItems
        End Function

    End Class

    ''' <summary>Items kept in order and also found by a case-insensitive key.</summary>
    Public Class KeyedItems(Of T)

        Private ReadOnly mzList As New List(Of T)
        Private ReadOnly mzByKey As New Dictionary(Of String, T)(StringComparer.OrdinalIgnoreCase)

        Friend Sub Add(ByVal rstrKey As String, ByVal rzItem As T)
            mzByKey.Add(rstrKey, rzItem)
            mzList.Add(rzItem)
        End Sub

        Friend Sub Clear()
            mzByKey.Clear()
            mzList.Clear()
        End Sub

        Friend Function ContainsKey(ByVal rstrKey As String) As Boolean
            Return mzByKey.ContainsKey(rstrKey)
        End Function

        Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As T
            Get
                Return mzList(rintIndex)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal rstrKey As String) As T
            Get
                Return mzByKey(rstrKey)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return mzList.Count
            End Get
        End Property

        Public Function GetEnumerator() As List(Of T).Enumerator
            Return mzList.GetEnumerator()
        End Function

    End Class

    Public Class ValueListsCollection
        Inherits KeyedItems(Of ValueList)

        Public Overloads Function Add(ByVal rstrKey As String) As ValueList
            Dim lzList As New ValueList
            Add(rstrKey, lzList)
            Return lzList
        End Function

        Public Function Exists(ByVal rstrKey As String) As Boolean
            Return ContainsKey(rstrKey)
        End Function

    End Class

#End Region

#Region " UI elements and editors "

    ''' <summary>
    ''' A part of the grid found by position. The grid's main element finds the element under a
    ''' point; that element knows the cell it shows, if any.
    ''' </summary>
    Public Class UIElement

        Private ReadOnly mzGrid As UltraWinGrid.UltraGrid
        Private ReadOnly mzContext As Object

        Friend Sub New(ByVal rzGrid As UltraWinGrid.UltraGrid, ByVal rzContext As Object)
            mzGrid = rzGrid
            mzContext = rzContext
        End Sub

        ''' <summary>Nothing only for a point outside the grid.</summary>
        Public Function ElementFromPoint(ByVal rzPoint As Point) As UIElement
            If Not mzGrid.ClientRectangle.Contains(rzPoint) Then Return Nothing
            Return New UIElement(mzGrid, mzGrid.CellFromPoint(rzPoint))
        End Function

        ''' <summary>The object of the asked type this element shows, or Nothing.</summary>
        Public Function GetContext(ByVal rzType As Type) As Object
            If mzContext IsNot Nothing AndAlso rzType.IsInstanceOfType(mzContext) Then Return mzContext
            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' The editor of a cell. While the cell is in edit mode its members act on the grid's overlay
    ''' editing control (a TextBox or ComboBox, late bound as both have the same selection members);
    ''' otherwise there is no selectable text.
    ''' </summary>
    Public Class EmbeddableEditorBase

        Private ReadOnly mzControl As Object

        Friend Sub New(ByVal rzControl As Control)
            mzControl = rzControl
        End Sub

        Public ReadOnly Property SupportsSelectableText As Boolean
            Get
                Return mzControl IsNot Nothing
            End Get
        End Property

        Public Property SelectionStart As Integer
            Get
                Return mzControl.SelectionStart
            End Get
            Set(ByVal rintValue As Integer)
                mzControl.SelectionStart = rintValue
            End Set
        End Property

        Public Property SelectionLength As Integer
            Get
                Return mzControl.SelectionLength
            End Get
            Set(ByVal rintValue As Integer)
                mzControl.SelectionLength = rintValue
            End Set
        End Property

        Public ReadOnly Property TextLength As Integer
            Get
                Return CStr(mzControl.Text).Length
            End Get
        End Property

        Public Property SelectedText As String
            Get
                Return mzControl.SelectedText
            End Get
            Set(ByVal rstrValue As String)
                mzControl.SelectedText = rstrValue
            End Set
        End Property

    End Class

    ''' <summary>The editor of a cell whose column has an input mask.</summary>
    Public Class EditorWithMask
        Inherits EmbeddableEditorBase

        Friend Sub New(ByVal rzControl As Control)
            MyBase.New(rzControl)
        End Sub

    End Class

#End Region

End Namespace
