''' <summary>
''' The MultiValue dynamic-array functions. Attributes are separated by the attribute mark AM
''' (254) and values by the value mark VM (253); positions are 1-based.
''' </summary>
Public Class Functions
    Private Const AM As Char = ChrW(254)
    Private Const VM As Char = ChrW(253)

    ''' <summary>
    ''' Returns the attribute at that position, or "" past the end.
    ''' </summary>
    Public Function Extract(ByVal dynArray As String, ByVal attribute As Integer) As String
        Dim attributes() As String = dynArray.Split(AM)
        If attribute < 1 OrElse attribute > attributes.Length Then
            Return ""
        End If
        Return attributes(attribute - 1)
    End Function

    ''' <summary>
    ''' Returns the value at that position of the attribute, or "" past the end.
    ''' </summary>
    Public Function Extract(ByVal dynArray As String, ByVal attribute As Integer, ByVal value As Integer) As String
        Dim values() As String = Extract(dynArray, attribute).Split(VM)
        If value < 1 OrElse value > values.Length Then
            Return ""
        End If
        Return values(value - 1)
    End Function

    ''' <summary>
    ''' Removes the attribute and its mark.
    ''' </summary>
    Public Function Delete(ByVal dynArray As String, ByVal attribute As Integer) As String
        Dim attributes As New List(Of String)(dynArray.Split(AM))
        If attribute >= 1 AndAlso attribute <= attributes.Count Then
            attributes.RemoveAt(attribute - 1)
        End If
        Return String.Join(AM, attributes)
    End Function

    ''' <summary>
    ''' The number of parts separated by the delimiter, 0 for "".
    ''' </summary>
    Public Function Dcount(ByVal dynArray As String, ByVal delimiter As String) As Integer
        If dynArray = "" Then
            Return 0
        End If
        Return dynArray.Split(New String() {delimiter}, StringSplitOptions.None).Length
    End Function

    ''' <summary>
    ''' Inserts a new value before the value at that position of the attribute, padding with
    ''' marks where the array is shorter.
    ''' </summary>
    Public Function Insert(ByVal dynArray As String, ByVal attribute As Integer, ByVal value As Integer, ByVal newValue As String) As String
        Dim attributes As New List(Of String)(dynArray.Split(AM))
        While attributes.Count < attribute
            attributes.Add("")
        End While
        Dim values As New List(Of String)
        If attributes(attribute - 1) <> "" Then
            values.AddRange(attributes(attribute - 1).Split(VM))
        End If
        While values.Count < value - 1
            values.Add("")
        End While
        values.Insert(value - 1, newValue)
        attributes(attribute - 1) = String.Join(VM, values)
        Return String.Join(AM, attributes)
    End Function
End Class
