''' <summary>
''' Maps string names to string values through two parallel arrays used from index 1 to the map
''' size, so index 0 stays unused. addElement replaces the value of an existing name or else grows
''' both arrays by one. Lookups scan linearly in insertion order, and the first matching slot wins.
''' </summary>
Public Class StringMap
    Private nameList() As String
    Private elementList() As String
    Private mapSize As Integer

    Public Sub New()
        mapSize = 0
    End Sub

    Public Sub setsize(ByVal sz As Integer)
        mapSize = sz
    End Sub
    Public Function getSize() As Integer
        Return mapSize
    End Function
    Public Sub addElement(ByVal name As String, ByVal value As String)
        Dim alreadyExists As Boolean
        Dim i As Integer = 1
        Dim pozition As Integer
        While (Not alreadyExists And i <= mapSize)
            If (nameList(i) = name) Then
                pozition = i
                alreadyExists = True
            Else : i += 1
            End If
        End While

        If (alreadyExists) Then
            elementList(pozition) = value
            Exit Sub
        End If

        ' ReDim Preserve to mapSize gives indices 0 to mapSize, so the new pair lands in the last
        ' slot. For example, the third distinct name goes to index 3.
        mapSize += 1
        ReDim Preserve nameList(mapSize)
        ReDim Preserve elementList(mapSize)

        nameList(mapSize) = name
        elementList(mapSize) = value
    End Sub
    Public Sub ClearElement(ByVal name As String)
        Dim found As Boolean
        Dim i As Integer = 1
        While (Not found And i <= mapSize)
            If (nameList(i) = name) Then
                ' Only the name is blanked. The value and slot remain, so getSize still counts it
                ' and getKey returns an empty string there.
                nameList(i) = ""
                Exit Sub

            Else : i += 1
            End If
        End While
    End Sub
    Public Function findElement(ByVal name As String) As Object
        Dim found As Boolean
        For i = 1 To mapSize
            If (nameList(i) = name) Then
                found = True
                Return elementList(i)
            End If
        Next
        Return Nothing
    End Function
    Public Function getElementIndex(ByVal name As String) As Integer
        Dim found As Boolean
        For i = 1 To mapSize
            If (nameList(i) = name) Then
                found = True
                Return i
            End If
        Next
        If Not found Then
            Return -1
        End If
        Return 0
    End Function
    Public Function contains(ByVal name As String) As Boolean
        ' A name stored with a Nothing value also reads as absent here.
        If (findElement(name) Is Nothing) Then
            Return False
        End If
        Return True
    End Function
    Public Function getKey(ByVal i As Integer) As String
        Return nameList(i)
    End Function

End Class
