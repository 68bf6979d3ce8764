' Stands in for the host program's API (ZalvaRen.Cimera.Common): its string lists and keyed collections.
Namespace ZalvaRen.Cimera.Common

    ''' <summary>
    ''' An ordered list of strings, 0-based. ToString joins the values with commas.
    ''' </summary>
    Public Class Strings
        Implements IEnumerable(Of String)

        Private mzValues As New List(Of String)

        Public Sub Add(ByVal rstrValue As String)
            mzValues.Add(rstrValue)
        End Sub

        Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As String
            Get
                Return mzValues(rintIndex)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return mzValues.Count
            End Get
        End Property

        Public Function Contains(ByVal rstrValue As String) As Boolean
            Return mzValues.Contains(rstrValue)
        End Function

        Public Function Exists(ByVal rstrValue As String) As Boolean
            Return mzValues.Contains(rstrValue)
        End Function

        Public Overloads Function ToString(ByVal rstrSeparator As String) As String
            Return String.Join(rstrSeparator, mzValues)
        End Function

        Public Overrides Function ToString() As String
            Return ToString(",")
        End Function

        Public Function GetEnumerator() As IEnumerator(Of String) Implements IEnumerable(Of String).GetEnumerator
            Return mzValues.GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mzValues.GetEnumerator
        End Function
    End Class

    ''' <summary>
    ''' The keys of valid links that apply to an item type.
    ''' </summary>
    Public Class KeyList
        Inherits Strings
    End Class

    ''' <summary>
    ''' Strings stored under keys, keys kept in the order they were added.
    ''' </summary>
    Public Class StringCollection

        Private mzValues As New Dictionary(Of String, String)
        Private mzKeys As New Strings

        Public Sub Add(ByVal rstrValue As String, ByVal rstrKey As String)
            mzValues.Add(rstrKey, rstrValue)
            mzKeys.Add(rstrKey)
        End Sub

        Default Public ReadOnly Property Item(ByVal rstrKey As String) As String
            Get
                Return mzValues(rstrKey)
            End Get
        End Property

        Public Function Exists(ByVal rstrKey As String) As Boolean
            Return mzValues.ContainsKey(rstrKey)
        End Function

        Public ReadOnly Property Keys() As Strings
            Get
                Return mzKeys
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Holds the codes that the host's collection operations return.
    ''' </summary>
    Public MustInherit Class KeyedCollectionBase
        Public Enum ErrorValues
            NoError = 0
            LockObtained = 1
        End Enum
    End Class

    ''' <summary>
    ''' Objects kept in order under their object ids. Item by Integer is 1-based.
    ''' </summary>
    Public Class CimeraCollection(Of T)
        Inherits KeyedCollectionBase
        Implements IEnumerable(Of T)

        Private mzItems As New List(Of T)
        Private mzByKey As New Dictionary(Of String, T)

        Public Sub Add(ByVal rstrKey As String, ByVal rzItem As T)
            mzByKey.Add(rstrKey, rzItem)
            mzItems.Add(rzItem)
        End Sub

        Public Function Exists(ByVal rstrKey As String) As Boolean
            Return mzByKey.ContainsKey(rstrKey)
        End Function

        Default Public ReadOnly Property Item(ByVal rstrKey As String) As T
            Get
                Return mzByKey(rstrKey)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As T
            Get
                Return mzItems(rintIndex - 1)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return mzItems.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return mzItems.GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mzItems.GetEnumerator
        End Function
    End Class

    Public Class FieldDefCollection
        Inherits CimeraCollection(Of FieldDef)
    End Class

    Public Class FormDisplayItemCollection
        Inherits CimeraCollection(Of FormDisplayItem)
    End Class

    Public Class UserCollection
        Inherits CimeraCollection(Of User)
    End Class

    ''' <summary>
    ''' The field values of an item or a link, under their field ids.
    ''' </summary>
    Public Class FieldDataCollection
        Inherits CimeraCollection(Of FieldData)

        Public Overloads Sub Add(ByVal rzField As FieldData)
            MyBase.Add(rzField.ID, rzField)
        End Sub
    End Class

End Namespace
