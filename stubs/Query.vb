' The query stream of the stand-in MVSP server (see MvspServer.vb): CALLC MVAPI.QUERY.STREAM run
' over the stored items.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

Partial Class Session
    ''' <summary>
    ''' MVAPI.QUERY.STREAM þ QUERY þ file þ with þ sortby þ columns þ itemids þþþþþ keywords: the
    ''' stream start, each row as one digit d, d digits of its byte length and its bytes, then 0.
    ''' A failed query answers its message in place of the stream start.
    ''' </summary>
    Private Sub Query(ByVal f() As String)
        If f(0) <> "MVAPI.QUERY.STREAM" Then
            Send(999, "[" & f(0) & "] Rule module not found")
            Return
        End If
        Dim rows As New List(Of String)
        Dim failure As String = RunQuery(f, rows)
        If failure <> "" Then
            WriteText("[MVSP000]" & failure & "|[MVSP001]")
            Return
        End If
        Dim stream As New MemoryStream
        Dim append As Action(Of Byte()) = Sub(bytes) stream.Write(bytes, 0, bytes.Length)
        append(MvspServer.Enc.GetBytes("[MVSP000]|[MVAPI_STREAM_START]|[MVSP001]"))
        For Each row As String In rows
            Dim bytes() As Byte = MvspServer.Enc.GetBytes(row)
            Dim length As String = bytes.Length.ToString()
            append(MvspServer.Enc.GetBytes(length.Length & length))
            append(bytes)
        Next
        append(MvspServer.Enc.GetBytes("0|[MVSP001]"))
        Write(stream.ToArray())
    End Sub

    ''' <summary>Fills the rows: the item id (unless ID-SUPP), then one attribute per column.
    ''' Returns "" or the message of a failure.</summary>
    Private Function RunQuery(ByVal f() As String, ByVal rows As List(Of String)) As String
        SyncLock m_Server.DataLock
            Dim file As SortedDictionary(Of String, String) = FindFile(Field(f, 2))
            If file Is Nothing Then
                Return "[401] File '" & Field(f, 2) & "' not found"
            End If
            Dim dict As SortedDictionary(Of String, String) = FindFile("DICT " & Field(f, 2))
            Dim valueOf As Func(Of String, Integer, String) = Function(id, attribute) If(attribute = 0, id, Field(file(id).Split(AM), attribute - 1))

            Dim ids As New List(Of String)(file.Keys)
            Dim requested As List(Of String) = Tokens(Field(f, 6))
            If requested.Count > 0 Then
                ids = requested.FindAll(Function(id) file.ContainsKey(id))
            End If

            ' WITH col op "value", all must hold
            Dim clauses As List(Of String) = Tokens(Field(f, 3))
            For i As Integer = 0 To clauses.Count - 1 Step 4
                Dim attribute As Integer = If(i + 3 < clauses.Count AndAlso clauses(i).ToUpperInvariant() = "WITH", Column(clauses(i + 1), dict), -1)
                Dim op As Integer = If(attribute < 0, -1, Array.IndexOf({"=", "#", "<", ">", "<=", ">=", "EQ", "NE", "LT", "GT", "LE", "GE"}, clauses(i + 2).ToUpperInvariant()) Mod 6)
                If op < 0 Then
                    Return "Invalid WITH clause: " & Field(f, 3)
                End If
                Dim value As String = clauses(i + 3)
                ids = ids.FindAll(Function(id)
                                      Dim c As Integer = Compare(valueOf(id, attribute), value)
                                      Return {c = 0, c <> 0, c < 0, c > 0, c <= 0, c >= 0}(op)
                                  End Function)
            Next

            ' BY col / BY-DSND col, then the id
            Dim sorts As New List(Of Integer)
            Dim sortby As List(Of String) = Tokens(Field(f, 4))
            For i As Integer = 0 To sortby.Count - 1 Step 2
                Dim keyword As String = sortby(i).ToUpperInvariant()
                Dim attribute As Integer = If(i + 1 < sortby.Count AndAlso (keyword = "BY" OrElse keyword = "BY-DSND"), Column(sortby(i + 1), dict), -1)
                If attribute < 0 Then
                    Return "Invalid sort clause: " & Field(f, 4)
                End If
                ' a descending sort is kept as the negative of attribute number + 1
                sorts.Add(If(keyword = "BY", attribute + 1, -attribute - 1))
            Next
            If sorts.Count > 0 Then
                ids.Sort(Function(a, b)
                             For Each sort As Integer In sorts
                                 Dim c As Integer = Compare(valueOf(a, Math.Abs(sort) - 1), valueOf(b, Math.Abs(sort) - 1))
                                 If c <> 0 Then
                                     Return If(sort > 0, c, -c)
                                 End If
                             Next
                             Return String.CompareOrdinal(a, b)
                         End Function)
            End If

            Dim columns As New List(Of Integer)
            Dim idSupp As Boolean = Tokens(Field(f, 11)).Exists(Function(t) t.ToUpperInvariant() = "ID-SUPP")
            For Each name As String In Tokens(Field(f, 5))
                Dim attribute As Integer = Column(name, dict)
                If name.ToUpperInvariant() = "ID-SUPP" Then
                    idSupp = True
                ElseIf attribute < 0 Then
                    Return "[" & name & "] is not in the dictionary"
                Else
                    columns.Add(attribute)
                End If
            Next
            For Each id As String In ids
                Dim row As New List(Of String)
                If Not idSupp Then
                    row.Add(id)
                End If
                row.AddRange(columns.ConvertAll(Function(attribute) valueOf(id, attribute)))
                rows.Add(String.Join(AM, row))
            Next
        End SyncLock
        Return ""
    End Function

    ''' <summary>The attribute number of *A&lt;n&gt; or of a DICT item (its attribute 2), or -1.</summary>
    Private Shared Function Column(ByVal name As String, ByVal dict As SortedDictionary(Of String, String)) As Integer
        Dim number As Match = Regex.Match(name, "^\*A(\d+)$", RegexOptions.IgnoreCase)
        If number.Success Then
            Return CInt(number.Groups(1).Value)
        End If
        Dim body As String = Nothing
        Dim attribute As Integer
        If dict IsNot Nothing AndAlso dict.TryGetValue(name, body) AndAlso Integer.TryParse(Field(body.Split(AM), 1), attribute) Then
            Return attribute
        End If
        Return -1
    End Function

    ''' <summary>Numbers compare as numbers, anything else by character codes.</summary>
    Private Shared Function Compare(ByVal a As String, ByVal b As String) As Integer
        Dim x, y As Double
        If Double.TryParse(a, NumberStyles.Float, CultureInfo.InvariantCulture, x) AndAlso Double.TryParse(b, NumberStyles.Float, CultureInfo.InvariantCulture, y) Then
            Return x.CompareTo(y)
        End If
        Return Math.Sign(String.CompareOrdinal(a, b))
    End Function

    ''' <summary>Words separated by spaces; a quoted one may hold spaces.</summary>
    Private Shared Function Tokens(ByVal text As String) As List(Of String)
        Dim result As New List(Of String)
        For Each token As Match In Regex.Matches(text, """[^""]*""|'[^']*'|\S+")
            Dim word As String = token.Value
            If word.Length >= 2 AndAlso (word(0) = """"c OrElse word(0) = "'"c) Then
                word = word.Substring(1, word.Length - 2)
            End If
            result.Add(word)
        Next
        Return result
    End Function
End Class
