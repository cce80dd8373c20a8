''' <summary>
''' Maps a pair of string keys to a string value through three parallel arrays used from index 1 to
''' the map size. A pair matches only when both keys equal the stored ones, so (A,B) and (B,A) are
''' separate entries. addElement overwrites a matching pair's value or appends a new slot, and
''' lookups scan linearly from index 1.
''' </summary>
Public Class ThirdStringMap
    Private nameListA() As String
    Private nameListB() As String
    Private elementList() As String
    Private mapSize As Integer

    Public Sub New()
        mapSize = 0
    End Sub

    Public Function getSize() As Integer
        Return mapSize
    End Function
    Public Sub addElement(ByVal nameA As String, ByVal nameB As String, ByVal value As String)
        Dim alreadyExists As Boolean
        Dim i As Integer = 1
        Dim pozition As Integer
        While (Not alreadyExists And i <= mapSize)
            ' VB's And evaluates both comparisons. A slot is reused only when both halves match.
            If (nameListA(i) = nameA And nameListB(i) = nameB) Then
                pozition = i
                alreadyExists = True
            Else : i += 1
            End If
        End While

        If (alreadyExists) Then
            elementList(pozition) = value
            Exit Sub
        End If

        mapSize += 1
        ReDim Preserve nameListA(mapSize)
        ReDim Preserve nameListB(mapSize)
        ReDim Preserve elementList(mapSize)

        nameListA(mapSize) = nameA
        nameListB(mapSize) = nameB
        elementList(mapSize) = value
    End Sub

    Public Function findElement(ByVal nameA As String, ByVal nameB As String) As Object
        Dim found As Boolean
        For i = 1 To mapSize
            If (nameListA(i) = nameA And nameListB(i) = nameB) Then
                found = True
                Return elementList(i)
            End If
        Next
        Return Nothing
    End Function
    Public Function contains(ByVal nameA As String, ByVal nameB As String) As Boolean

        ' A pair stored with a Nothing value also reads as absent.
        If (findElement(nameA, nameB) Is Nothing) Then
            Return False
        End If
        Return True
    End Function

    Public Function getElementIndex(ByVal nameA As String, ByVal nameB As String) As Integer
        Dim found As Boolean
        For i = 1 To mapSize
            If (nameListA(i) = nameA And nameListB(i) = nameB) Then
                found = True
                Return i
            End If
        Next
        If Not found Then
            ' An unknown pair gives -1. Valid indexes run from 1 to getSize and can be passed to
            ' getFirstKey and getSecondKey.
            Return -1
        End If
        Return 0
    End Function

    Public Function getFirstKey(ByVal i As Integer) As String
        Return nameListA(i)
    End Function


    Public Function getSecondKey(ByVal i As Integer) As String
        Return nameListB(i)
    End Function

End Class
