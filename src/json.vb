''' <summary>
''' A small JSON reader that turns text into a tree of json_value nodes and looks nodes up by a path
''' of IDs. Setting json.Text trims the input, resets the cursor and dispatches on the first
''' non-space character to __parser_list, __parser_array or __parser_value. These recurse through
''' one shared json_content cursor, so each call resumes exactly where the previous one stopped.
''' Objects and arrays both become nodes of TYPE array with children in VALUES; object members take
''' their key as ID and array elements their index as text. Scalars keep a String, Boolean or Double
''' in VALUE, which the To* helpers convert, falling back to a default when conversion throws.
''' </summary>
Public Class json_value
    Public ID As String
    ''' <summary>
    ''' Objects and arrays share the array type, so only the children's IDs, keys or index text,
    ''' tell them apart.
    ''' </summary>
    Public TYPE As json_type
    ''' <summary>
    ''' Holds a String, Boolean or Double for scalar nodes and stays Nothing for null and container
    ''' nodes.
    ''' </summary>
    Public VALUE As Object
    ''' <summary>
    ''' Children of a container; a container written as {} or [] gives a zero-length array here.
    ''' </summary>
    Public VALUES As json_value()

    Public Function ToBool() As Boolean
        Dim res As Boolean = False
        Try
            ' Late-bound conversion of the stored object; a null node converts to False, and text
            ' that is not a boolean throws, which is swallowed so False is returned.
            res = VALUE
        Catch ex As Exception

        End Try
        Return res
    End Function

    Public Function ToText() As String
        Dim res As String = ""
        Try
            ' A null node has no VALUE, so ToString throws and the empty string is returned; a
            ' Double is formatted with the current culture, unlike the invariant parse.
            res = VALUE.ToString
        Catch ex As Exception

        End Try
        Return res
    End Function

    Public Function ToInteger() As Integer
        Dim res As Integer = 0
        Try
            ' A Double is rounded to the nearest integer with halves going to even, so 2.5 gives
            ' 2; values out of range or non-numeric text throw and give 0.
            res = VALUE
        Catch ex As Exception

        End Try
        Return res
    End Function

    Public Function ToDouble() As Double
        Dim res As Double = 0
        Try
            ' Text holding a number is converted with the current culture; a boolean converts True
            ' to -1 and False to 0.
            res = VALUE
        Catch ex As Exception

        End Try
        Return res
    End Function
End Class

Public Enum json_type
    [null] = 0
    [numeric] = 1
    [text] = 2
    [bool] = 3
    ''' <summary>
    ''' Used for both JSON objects and JSON arrays.
    ''' </summary>
    [array] = 4
End Enum

''' <summary>
''' Holds the parsed top-level nodes; assigning Text replaces them with a fresh parse.
''' </summary>
Public Class json
    ''' <summary>
    ''' Members of a root object, elements of a root array, or a single scalar; Nothing when the
    ''' text is empty.
    ''' </summary>
    Private varValue() As json_value
    ''' <summary>
    ''' One cursor serves every parser method, so nested calls advance the same offset.
    ''' </summary>
    Private varContent As New json_content

    Private Class json_content
        Private varText As String = ""
        Private varOffset As Integer = 0

        ''' <summary>
        ''' Spaces, tabs and line breaks are skipped.
        ''' </summary>
        Public Sub SkipSpace()
            Do While Not IsEnd()
                ' InStr gives 0 when the character is not a space, tab, CR or LF, which ends the
                ' skip.
                If InStr(" " & vbTab & vbCrLf, varText.Substring(varOffset, 1)) = 0 Then Exit Sub
                varOffset += 1
            Loop
        End Sub

        Property Text As String
            Get
                Return varText
            End Get
            Set(ByVal Value As String)
                varText = Value.Trim()
            End Set
        End Property

        Property Offset As Integer
            Get
                Return varOffset
            End Get
            Set(ByVal Value As Integer)
                varOffset = Value
            End Set
        End Property

        Public Readonly Property Length As Integer
            Get
                Return varText.Length
            End Get
        End Property

        Public Function IsEnd() As Boolean
            ' Offsets at or past the length count as the end, so callers check this before
            ' indexing the text.
            Return (varOffset >= varText.Length)
        End Function


        ''' <summary>
        ''' With Seek 0 this only peeks: white space is skipped and the offset stays on the returned
        ''' character, letting the parser decide before consuming it with Offset += 1.
        ''' </summary>
        Public Function GetChar(Optional ByVal Seek As Integer = 1) As String
            SkipSpace()
            If varOffset < Length Then
                Dim res As String = varText.Substring(varOffset, 1)
                varOffset += Seek
                Return res
            End If
            Return ""
        End Function

        ''' <summary>
        ''' Returns "" at the end of the text; otherwise the first character is always taken. If it
        ''' is a quote, reading ends after the next unescaped quote, which is kept, so "ab" returns
        ''' with both quotes and a backslash escape is kept as it stands. Otherwise reading ends
        ''' before a separator or white space.
        ''' </summary>
        Public Function GetWord() As String
            Dim res As String = ""
            Dim first_char As String = ""

            SkipSpace()
            If IsEnd() Then Return res
            first_char = varText.Substring(varOffset, 1)
            res = first_char
            varOffset += 1

            Do While Not IsEnd()
                Dim curr_char As String = varText.Substring(varOffset, 1)

                ' A backslash inside a quoted word is copied together with the next character, so
                ' an escaped quote does not end the word.
                If (first_char = """") And (curr_char = "\") And (varOffset + 1 < Length) Then
                    res += varText.Substring(varOffset, 2)
                    varOffset += 2
                    Continue Do
                End If
                If (first_char = """") And (curr_char = """") Then
                    res += """"
                    varOffset += 1
                    Exit Do
                End If
                ' Unquoted words such as numbers, true or null stop before these characters,
                ' leaving them for the caller to read.
                If first_char <> """" And InStr(",:{}[] " & vbTab & vbCrLf, curr_char) > 0 Then Exit Do

                res += curr_char
                varOffset += 1
            Loop

            Return res
        End Function
    End Class

    ''' <summary>
    ''' OnlyValue is set for array elements and a top-level scalar, which carry no key; otherwise
    ''' one object member, key, colon and value, is read.
    ''' </summary>
    Private Function __parser_value(Optional OnlyValue As Boolean = False) As json_value
        Dim res As New json_value

        ' Containers are checked before any key is read, so a nested container met where a key is
        ' expected gets an empty ID.
        Select Case varContent.GetChar(0)
            Case "{"
                varContent.Offset += 1
                res.ID = ""
                res.TYPE = json_type.array
                res.VALUES = __parser_list()
                Return res
            Case "["
                varContent.Offset += 1
                res.ID = ""
                res.TYPE = json_type.array
                res.VALUES = __parser_array()
                Return res
        End Select
        If OnlyValue Then
            res.ID = ""
            Select Case varContent.GetChar(0)
                Case "{"
                    varContent.Offset += 1
                    res.TYPE = json_type.array
                    res.VALUES = __parser_list()
                Case "["
                    varContent.Offset += 1
                    res.TYPE = json_type.array
                    res.VALUES = __parser_array()
                Case Else
                    Dim curr_text As String = varContent.GetWord
                    If Not curr_text = "" Then
                        If curr_text.StartsWith("""") Then
                            res.TYPE = json_type.text
                            If curr_text.Length > 2 Then
                                ' Strips the surrounding quotes and decodes the escapes: a
                                ' 4-character "ab" becomes ab, and an empty quoted pair becomes "".
                                res.VALUE = System.Text.RegularExpressions.Regex.Unescape(curr_text.Substring(1, curr_text.Length - 2))
                            Else
                                res.VALUE = ""
                            End If
                        ElseIf curr_text.ToUpper = "TRUE" Then
                            res.TYPE = json_type.bool
                            res.VALUE = True
                        ElseIf curr_text.ToUpper = "FALSE" Then
                            res.TYPE = json_type.bool
                            res.VALUE = False
                        ElseIf curr_text.ToUpper = "NULL" Then
                            res.TYPE = json_type.null
                        Else
                            res.TYPE = json_type.numeric
                            ' Any other word is parsed as a number in the invariant culture, so
                            ' 1.5 reads the same on every locale; a word that is not a number
                            ' throws a FormatException out of the parse.
                            res.VALUE = Double.Parse(curr_text, Globalization.CultureInfo.InvariantCulture)
                        End If
                    Else
                        ' Only the end of the text remained, so no node is built.
                        Return Nothing
                    End If
            End Select
        Else
            ' Quotes are stripped from the key but escapes are not decoded; for "name" the ID
            ' becomes name.
            res.ID = varContent.GetWord().Replace("""", "")
            ' Without a colon the member keeps only its ID, and TYPE stays at its default of null.
            If varContent.GetChar(0) = ":" Then
                varContent.Offset += 1
                Select Case varContent.GetChar(0)
                    Case "{"
                        varContent.Offset += 1
                        res.TYPE = json_type.array
                        res.VALUES = __parser_list()
                    Case "["
                        varContent.Offset += 1
                        res.TYPE = json_type.array
                        res.VALUES = __parser_array()
                    Case Else
                        Dim curr_text As String = varContent.GetWord
                        If curr_text.StartsWith("""") Then
                            res.TYPE = json_type.text
                            If curr_text.Length > 2 Then
                                res.VALUE = System.Text.RegularExpressions.Regex.Unescape(curr_text.Substring(1, curr_text.Length - 2))
                            Else
                                res.VALUE = ""
                            End If
                        ElseIf curr_text.ToUpper() = "TRUE" Then
                            res.TYPE = json_type.bool
                            res.VALUE = True
                        ElseIf curr_text.ToUpper() = "FALSE" Then
                            res.TYPE = json_type.bool
                            res.VALUE = False
                        ElseIf curr_text.ToUpper() = "NULL" Or curr_text = "" Then
                            ' A null, or a value missing at the end of the text, keeps no VALUE.
                            res.TYPE = json_type.null
                        Else
                            res.TYPE = json_type.numeric
                            res.VALUE = Double.Parse(curr_text, Globalization.CultureInfo.InvariantCulture)
                        End If
                End Select
            End If
        End If
        Return res
    End Function

    Private Function __parser_array() As json_value()
        Dim res() As json_value = Nothing
        ' An empty array is consumed and returned with zero elements.
        If varContent.GetChar(0) = "]" Then varContent.Offset += 1 : Return New json_value() {}
        Do While Not varContent.IsEnd()
            Dim value As json_value = __parser_value(True)
            Dim curr_char As String = varContent.GetChar(0)
            Select Case curr_char
                Case "]", ","
                    ' Each comma or closing bracket stores the element read just before it: for
                    ' [1,2], 1 is stored at the comma and 2 at the bracket, which also ends the
                    ' loop.
                    varContent.Offset += 1

                    If res Is Nothing = True Then
                        ReDim res(0)
                    Else
                        ' The array grows by one slot per element, copying the existing entries
                        ' each time.
                        ReDim Preserve res(res.Length)
                    End If
                    res(res.Length - 1) = value

                    If curr_char = "]" Then Exit Do
                Case Else
                    ' Any other character, including the end of the text, stops the loop without
                    ' storing the pending element, and the result can then be Nothing.
                    Exit Do
            End Select
        Loop
        If res Is Nothing = False Then
            For id As Integer = 0 To res.Count - 1
                If Not res(id) Is Nothing Then
                    ' Index text lets a path segment such as "0" select the first element.
                    res(id).ID = id.ToString
                End If
            Next
        End If
        Return res
    End Function

    ''' <summary>
    ''' Same pattern as __parser_array, but members keep their keys as IDs. An empty object gives
    ''' no members; otherwise Nothing is returned when no member was read.
    ''' </summary>
    Private Function __parser_list() As json_value()
        Dim res() As json_value = Nothing
        If varContent.GetChar(0) = "}" Then varContent.Offset += 1 : Return New json_value() {}
        Do While Not varContent.IsEnd()
            ' Each member is read as key, colon and value, so its ID is the key.
            Dim value As json_value = __parser_value()
            Dim curr_char As String = varContent.GetChar(0)
            Select Case curr_char
                Case "}", ","
                    varContent.Offset += 1

                    If res Is Nothing = True Then
                        ReDim res(0)
                    Else
                        ReDim Preserve res(res.Length)
                    End If
                    res(res.Length - 1) = value

                    ' The closing brace is consumed before returning, so the caller's cursor sits
                    ' after the object.
                    If curr_char = "}" Then Exit Do
                Case Else
                    Exit Do
            End Select
        Loop
        Return res
    End Function

    Property Text As String
        Get
            Return varContent.Text
        End Get
        Set(ByVal value As String)
            ' Setting Text parses at once; the getter gives back the trimmed text, not the text as
            ' assigned.
            varContent.Text = value.Trim()
            varContent.Offset = 0

            Select Case varContent.GetChar(0)
                Case "{"
                    varContent.Offset += 1
                    varValue = __parser_list()
                Case "["
                    varContent.Offset += 1
                    varValue = __parser_array()
                ' Empty or all-space text leaves no nodes, so Count returns 0.
                Case ""
                    varValue = Nothing
                Case Else
                    ' A bare scalar at the top level becomes the only node, with an empty ID.
                    ReDim varValue(0)
                    varValue(0) = __parser_value(True)
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Counts only top-level nodes, not every node in the tree.
    ''' </summary>
    Public Function Count() As Integer
        If varValue Is Nothing Then Return 0
        Return varValue.Count
    End Function

    Public Function Value() As json_value()
        ' The stored array itself is returned, so changing its elements changes the parsed tree.
        Return varValue
    End Function

    ''' <summary>
    ''' Every segment but the last descends one level, and a segment that matches nothing gives
    ''' Nothing; the last selects the node itself. Matching
    ''' compares upper-cased text when IgnoreCase is set. For {"0","devices","0"} on a top-level
    ''' array, this picks the first element, then its devices member, then that list's first entry.
    ''' </summary>
    Public Function Value(path() As String, Optional ByVal IgnoreCase As Boolean = False) As json_value
        If path Is Nothing = False Then
            Dim src() As json_value = varValue
            ' Each segment before the last looks up a child by ID at the current level and steps
            ' into it.
            For index As Integer = 0 To path.Length - 2
                If src Is Nothing = False Then
                    Dim key As String = If(IgnoreCase, path(index).ToUpper(), path(index))
                    Dim next_src() As json_value = Nothing
                    For sub_index As Integer = 0 To src.Length - 1
                        Dim sub_key As String = If(IgnoreCase, src(sub_index).ID.ToUpper, src(sub_index).ID)
                        If key = sub_key Then
                            ' A matched container steps into its children; a matched scalar is
                            ' wrapped in a one-element array, so a following segment can only
                            ' select it again by its own ID.
                            If src(sub_index).TYPE = json_type.array Then
                                next_src = src(sub_index).VALUES
                            Else
                                next_src = New json_value() {src(sub_index)}
                            End If
                            Exit For
                        End If
                    Next
                    ' When nothing matched, next_src is Nothing and the next pass, or the final
                    ' check, returns Nothing.
                    src = next_src
                Else
                    Return Nothing
                End If
            Next
            If src Is Nothing = False Then
                ' The last segment returns the first node whose ID matches, container or scalar; a
                ' one-segment path searches the top level only.
                Dim key As String = If(IgnoreCase, path(path.Length - 1).ToUpper, path(path.Length - 1))
                For index As Integer = 0 To src.Length - 1
                    Dim sub_key As String = If(IgnoreCase, src(index).ID.ToUpper, src(index).ID)
                    If key = sub_key Then
                        Return src(index)
                    End If
                Next
            End If
        End If
        Return Nothing
    End Function
End Class
