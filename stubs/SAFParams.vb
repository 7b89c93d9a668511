' Stand-in for the SAF host's params object (the ISAFParams the host hands out through
' newISAFParams): a tree of named entries, keys without regard to case, kept in insertion order.
' Every entry may hold a value and entries of its own. Written from ../shared/design.md.

Imports Mellaria.SAF.SAFParamsTypeLib

Public Class SAFParams
    Implements ISAFParams

    Private ReadOnly mEntries As New List(Of SAFParams)
    Private mValue As Object
    Private mHasValue As Boolean

    ''' <summary>The key this entry stands under in its parent.</summary>
    Public Property Key As String = ""

    ''' <summary>The entries under this one, in insertion order.</summary>
    Public ReadOnly Property Entries As IReadOnlyList(Of SAFParams)
        Get
            Return mEntries
        End Get
    End Property

    Friend ReadOnly Property HasValue As Boolean
        Get
            Return mHasValue
        End Get
    End Property

    Private Function Entry(ByVal key As String, ByVal create As Boolean) As SAFParams
        For Each e As SAFParams In mEntries
            If String.Equals(e.Key, key, StringComparison.OrdinalIgnoreCase) Then Return e
        Next
        If Not create Then Return Nothing
        Dim n As New SAFParams With {.Key = key}
        mEntries.Add(n)
        Return n
    End Function

    ''' <summary>Walks the keys; "" and "Value" stay on the entry reached so far.</summary>
    Friend Function Walk(ByVal keys() As Object, ByVal create As Boolean) As SAFParams
        Dim node As SAFParams = Me
        For Each k As Object In keys
            Dim s As String = Convert.ToString(k, Globalization.CultureInfo.InvariantCulture)
            If s = "" OrElse String.Equals(s, "Value", StringComparison.OrdinalIgnoreCase) Then Continue For
            node = node.Entry(s, create)
            If node Is Nothing Then Return Nothing
        Next
        Return node
    End Function

    ''' <summary>The entry's own value, else its first entry's.</summary>
    Friend ReadOnly Property EffectiveValue As Object
        Get
            If mHasValue Then Return mValue
            If mEntries.Count > 0 Then Return mEntries(0).EffectiveValue
            Return Nothing
        End Get
    End Property

    Public Property ParamsValue(ParamArray keys() As Object) As Object Implements ISAFParams.ParamsValue
        Get
            Dim node As SAFParams = Walk(keys, False)
            Return If(node Is Nothing, Nothing, node.EffectiveValue)
        End Get
        Set(ByVal value As Object)
            Dim node As SAFParams = Walk(keys, True)
            node.mValue = value
            node.mHasValue = True
        End Set
    End Property

    Public Function Exists(ByVal key As String) As Boolean Implements ISAFParams.Exists
        Return Entry(key, False) IsNot Nothing
    End Function

End Class
