Imports System.Text
''' <summary>
''' Reads JSON text: setting JSONStr parses it, and k is the top-level object. Keys keep their
''' order in the file; an empty object or array holds empty arrays. Text that is not one JSON
''' object throws FormatException.
''' </summary>
Friend Class JSON
    ''' <summary>
    ''' Boolean, Null and Number are told apart only by the scanned text in the last branch of
    ''' ReadValue.
    ''' </summary>
    Friend Enum JSONTYPE
        [Object]
        Array
        [String]
        Number
        [Boolean]
        Null
    End Enum
    Friend Class JSONObject
        ''' <summary>
        ''' Strings(i) is the key of Values(i). ReadValue fills both from the same loop, so they
        ''' always have equal length, and a key that appears twice is kept twice.
        ''' </summary>
        Friend Strings() As String = {}
        Friend Values() As JSONValue = {}
    End Class
    Friend Class JSONArray
        Friend Values() As JSONValue = {}
        ''' <summary>
        ''' ReadValue sets this to the slice of S from the opening bracket through the closing one,
        ''' so inner spaces and escapes stay as written: for {"a": [1, 2]} it is "[1, 2]".
        ''' </summary>
        Friend Text As String
        ''' <summary>The array's own JSON text, as it stands in the file.</summary>
        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class
    ''' <summary>
    ''' Strings holds the text of a string, number, true, false or null; Objects and Arrays are
    ''' set for their own type only.
    ''' </summary>
    Friend Class JSONValue
        Friend Type As JSONTYPE
        Friend Strings As String
        Friend Objects As JSONObject
        Friend Arrays As JSONArray
    End Class

    Friend k As JSONObject
    ''' <summary>
    ''' S is the whole text and P is the index of the next character to read. Every reader advances
    ''' P, and Fail reports P as the offset.
    ''' </summary>
    Private S As String
    Private P As Integer

    Friend Property JSONStr As String
        Get
            Return S
        End Get
        Set(ByVal value As String)
            S = value
            P = 0
            Dim v As JSONValue = ReadValue()
            SkipSpace()
            ' The value must be an object, and only whitespace may follow it. "{} x" fails with P
            ' at 3, and "[1]" fails once it has been read.
            If v.Type <> JSONTYPE.Object OrElse P < S.Length Then Fail()
            k = v.Objects
        End Set
    End Property

    Private Sub Fail()
        Throw New FormatException("JSON: unexpected text at " & P)
    End Sub

    Private Sub SkipSpace()
        While P < S.Length AndAlso Char.IsWhiteSpace(S(P))
            P += 1
        End While
    End Sub

    Private Function Peek() As Char
        SkipSpace()
        ' Reaching the end while a value, key or bracket is still expected throws, so truncated
        ' text never parses.
        If P >= S.Length Then Fail()
        Return S(P)
    End Function

    Private Sub Expect(ByVal c As Char)
        If Peek() <> c Then Fail()
        P += 1
    End Sub

    Private Function ReadValue() As JSONValue
        Dim v As New JSONValue
        Select Case Peek()
            Case "{"c
                v.Type = JSONTYPE.Object
                v.Objects = New JSONObject
                Dim Keys As New List(Of String), Values As New List(Of JSONValue)
                P += 1
                ' An empty object ends at once. Otherwise each member must start with a quote, so
                ' a trailing comma before } fails.
                If Peek() <> "}"c Then
                    Do
                        If Peek() <> """"c Then Fail()
                        Keys.Add(ReadString())
                        Expect(":"c)
                        Values.Add(ReadValue())
                        If Peek() <> ","c Then Exit Do
                        P += 1
                    Loop
                End If
                Expect("}"c)
                v.Objects.Strings = Keys.ToArray
                v.Objects.Values = Values.ToArray
            Case "["c
                v.Type = JSONTYPE.Array
                v.Arrays = New JSONArray
                Dim Start As Integer = P
                Dim Values As New List(Of JSONValue)
                P += 1
                If Peek() <> "]"c Then
                    Do
                        Values.Add(ReadValue())
                        If Peek() <> ","c Then Exit Do
                        P += 1
                    Loop
                End If
                Expect("]"c)
                v.Arrays.Values = Values.ToArray
                v.Arrays.Text = S.Substring(Start, P - Start)
            Case """"c
                v.Type = JSONTYPE.String
                v.Strings = ReadString()
            Case Else
                Dim Start As Integer = P
                ' Literals and numbers are scanned as one run of these characters and then judged
                ' whole: "true", "false" and "null" by name, and anything else through
                ' Double.TryParse with the invariant culture. An empty run (a stray } or ] where a
                ' value belongs) or a run like "tru" fails.
                While P < S.Length AndAlso "+-.0123456789eEtrufalsn".IndexOf(S(P)) >= 0
                    P += 1
                End While
                ' Strings keeps the number's text unchanged, for example "-1.5e3", and leaves any
                ' conversion to the reader.
                v.Strings = S.Substring(Start, P - Start)
                Select Case v.Strings
                    Case "true", "false" : v.Type = JSONTYPE.Boolean
                    Case "null" : v.Type = JSONTYPE.Null
                    Case Else
                        Dim d As Double
                        If Not Double.TryParse(v.Strings, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Fail()
                        v.Type = JSONTYPE.Number
                End Select
        End Select
        Return v
    End Function

    ''' <summary>Reads a quoted string at P and decodes its escapes.</summary>
    Private Function ReadString() As String
        Dim sb As New StringBuilder
        P += 1
        Do
            If P >= S.Length Then Fail()
            Dim c As Char = S(P)
            P += 1
            ' An unescaped quote ends the string, leaving P past it for the caller's next Peek or
            ' Expect.
            If c = """"c Then Exit Do
            If c <> "\"c Then
                sb.Append(c)
                Continue Do
            End If
            If P >= S.Length Then Fail()
            c = S(P)
            P += 1
            Select Case c
                Case """"c, "\"c, "/"c : sb.Append(c)
                Case "b"c : sb.Append(ChrW(8))
                Case "f"c : sb.Append(ChrW(12))
                Case "n"c : sb.Append(ChrW(10))
                Case "r"c : sb.Append(ChrW(13))
                Case "t"c : sb.Append(ChrW(9))
                Case "u"c
                    If P + 4 > S.Length Then Fail()
                    sb.Append(ChrW(Convert.ToInt32(S.Substring(P, 4), 16)))
                    P += 4
                Case Else : Fail()
            End Select
        Loop
        Return sb.ToString
    End Function
End Class
