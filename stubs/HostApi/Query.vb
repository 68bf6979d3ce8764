' Stands in for the host program's API (ZalvaRen.Cimera.Common): item queries and their results.
Namespace ZalvaRen.Cimera.Common

    ''' <summary>
    ''' One test on an item's field: Equals compares the value ignoring case; Includes asks whether
    ''' the value is one of a list.
    ''' </summary>
    Public Class QueryCondition

        Public Enum QueryOperator
            Equals
            Includes
        End Enum

        Private mstrFieldID As String
        Private mzOperator As QueryOperator
        Private mzValues As New Strings

        Public Sub New(ByVal rstrFieldID As String, ByVal rzOperator As QueryOperator, ByVal rstrValue As String)
            mstrFieldID = rstrFieldID
            mzOperator = rzOperator
            mzValues.Add(rstrValue)
        End Sub

        Public Sub New(ByVal rstrFieldID As String, ByVal rzOperator As QueryOperator, ByVal rzValues As Strings)
            mstrFieldID = rstrFieldID
            mzOperator = rzOperator
            mzValues = rzValues
        End Sub

        Friend Function IsMetBy(ByVal rzCI As CIObject) As Boolean
            Dim lstrValue As String = rzCI.GetValue(mstrFieldID)
            If mzOperator = QueryOperator.Includes Then Return mzValues.Contains(lstrValue)
            Return String.Equals(lstrValue, mzValues(0), StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    ''' <summary>
    ''' Met when all its conditions are met.
    ''' </summary>
    Public Class QueryAND
        Private mzConditions() As QueryCondition

        Public Sub New(ByVal ParamArray rzConditions() As QueryCondition)
            mzConditions = rzConditions
        End Sub

        Friend Function IsMetBy(ByVal rzCI As CIObject) As Boolean
            Return mzConditions.All(Function(rzCondition) rzCondition.IsMetBy(rzCI))
        End Function
    End Class

    ''' <summary>
    ''' Met when any of its blocks is met.
    ''' </summary>
    Public Class QueryOR
        Public ReadOnly Property QueryBlocks As New List(Of QueryAND)

        Friend Function IsMetBy(ByVal rzCI As CIObject) As Boolean
            Return QueryBlocks.Any(Function(rzBlock) rzBlock.IsMetBy(rzCI))
        End Function
    End Class

    ''' <summary>
    ''' Asks for the items of one kind (or of every kind, MultiType) that meet its conditions.
    ''' </summary>
    Public Class CIQuery
        Private mzObjType As CIObject.CIObjectType
        Private mzWhere As QueryOR

        Public Sub New(ByVal rzObjType As CIObject.CIObjectType, ByVal rzStemDetail As ge_CIDetail, ByVal rzVersionDetail As ge_CIDetail, _
                       ByVal rzLinkDetail As ge_CIDetail, ByVal rzWhere As QueryOR)
            mzObjType = rzObjType
            mzWhere = rzWhere
        End Sub

        Friend Function IsMetBy(ByVal rzCI As CIObject) As Boolean
            Return (mzObjType = CIObject.CIObjectType.MultiType OrElse rzCI.ObjType = mzObjType) AndAlso mzWhere.IsMetBy(rzCI)
        End Function
    End Class

    ''' <summary>
    ''' The items a query found. GetLiveObject is 1-based.
    ''' </summary>
    Public Class LiveObjects
        Private mzObjects As New List(Of CIObject)

        Friend Sub Add(ByVal rzCI As CIObject)
            mzObjects.Add(rzCI)
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return mzObjects.Count
            End Get
        End Property

        Public Function GetLiveObject(ByVal rintIndex As Integer) As CIObject
            Return mzObjects(rintIndex - 1)
        End Function
    End Class

End Namespace
