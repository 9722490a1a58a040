Imports System.IO
Imports System.Text
Imports BatchA.DeltaV.Fhx.Model

''' <summary>
''' Reads a DeltaV FHX export into its blocks. Comments are skipped anywhere, quoted strings are
''' unquoted and may span lines, bare words are kept as written.
''' </summary>
Public Module FhxLoader

    ''' <summary>
    ''' Word is any bare run of text, Quoted is the text between the quotes with escapes already
    ''' resolved, and Equal, Open and Close each stand for their one character.
    ''' </summary>
    Private Enum TokenKind
        Word
        Quoted
        Equal
        Open
        Close
    End Enum

    ''' <summary>
    ''' Line is the line the token starts on, so a quoted value spanning lines carries the line of
    ''' its opening quote.
    ''' </summary>
    Private Class Token
        Public Kind As TokenKind
        Public Value As String
        Public Line As Integer
    End Class

    ''' <summary>
    ''' Throws a FormatException naming the file and the line when the text does not parse.
    ''' </summary>
    Public Function Load(filePath As String) As FhxDocument
        ' The byte order mark selects UTF-16 (LE or BE) or UTF-8; without one the text is read as
        ' UTF-8.
        Dim text As String = File.ReadAllText(filePath, Encoding.UTF8)
        ' The whole text is tokenized before any parsing, so an unclosed comment or quote is
        ' reported even when the blocks before it are well formed.
        Dim reader As New Reader(filePath, Tokenize(filePath, text))

        Return New FhxDocument With {.FilePath = filePath, .Blocks = reader.ReadBlocks()}
    End Function

    ''' <summary>
    ''' The exception is returned rather than thrown, so every caller writes Throw Fail(...) and the
    ''' compiler sees that branch end there.
    ''' </summary>
    Private Function Fail(filePath As String, line As Integer, message As String) As Exception
        Return New FormatException($"{filePath}, line {line}: {message}")
    End Function

    Private Function Tokenize(filePath As String, text As String) As List(Of Token)
        Dim tokens As New List(Of Token)
        ' Lines are counted only at LF; a CR is skipped as whitespace, so a CRLF file counts each
        ' line once.
        Dim line As Integer = 1
        Dim i As Integer = 0

        While i < text.Length
            Dim c As Char = text(i)

            If c = vbLf Then
                line += 1
                i += 1

            ElseIf Char.IsWhiteSpace(c) Then
                i += 1

            ElseIf c = "/"c AndAlso i + 1 < text.Length AndAlso text(i + 1) = "*"c Then
                Dim commentEnd As Integer = text.IndexOf("*/", i + 2, StringComparison.Ordinal)
                If commentEnd < 0 Then Throw Fail(filePath, line, "comment is never closed")
                ' The newlines inside the comment are counted so later tokens keep their true
                ' line; a comment spanning three lines adds 2.
                line += text.Substring(i, commentEnd - i).Count(Function(x) x = vbLf)
                i = commentEnd + 2

            ElseIf c = """"c Then
                ' The token keeps the line of the opening quote, so an unclosed string is reported
                ' where it began rather than at the end of the file.
                Dim token As New Token With {.Kind = TokenKind.Quoted, .Line = line}
                Dim value As New StringBuilder()
                i += 1
                Do
                    If i >= text.Length Then Throw Fail(filePath, token.Line, "quoted text is never closed")
                    c = text(i)
                    If c = """"c Then Exit Do
                    ' \" and \\ stand for " and \; any other backslash is kept.
                    If c = "\"c AndAlso i + 1 < text.Length AndAlso (text(i + 1) = """"c OrElse text(i + 1) = "\"c) Then
                        i += 1
                        c = text(i)
                    End If
                    ' A newline inside quoted text advances the line count but stays in the value,
                    ' CR included, so a CRLF inside quotes comes through unchanged.
                    If c = vbLf Then line += 1
                    value.Append(c)
                    i += 1
                Loop
                ' This skips the closing quote that ended the loop.
                i += 1
                token.Value = value.ToString()
                tokens.Add(token)

            ElseIf c = "="c OrElse c = "{"c OrElse c = "}"c Then
                tokens.Add(New Token With {
                    .Kind = If(c = "="c, TokenKind.Equal, If(c = "{"c, TokenKind.Open, TokenKind.Close)),
                    .Value = c,
                    .Line = line})
                i += 1

            Else
                Dim start As Integer = i
                While i < text.Length AndAlso Not Char.IsWhiteSpace(text(i)) AndAlso "={}""".IndexOf(text(i)) < 0 AndAlso
                      Not (text(i) = "/"c AndAlso i + 1 < text.Length AndAlso text(i + 1) = "*"c)
                    i += 1
                End While
                tokens.Add(New Token With {.Kind = TokenKind.Word, .Value = text.Substring(start, i - start), .Line = line})
            End If
        End While

        Return tokens
    End Function

    ''' <summary>
    ''' Builds blocks from the tokens by the FHX grammar.
    ''' </summary>
    Private Class Reader
        Private ReadOnly _filePath As String
        Private ReadOnly _tokens As List(Of Token)
        ''' <summary>
        ''' This is the index of the next unread token, shared by every method. Each method leaves
        ''' it just past what it consumed.
        ''' </summary>
        Private _position As Integer

        Public Sub New(filePath As String, tokens As List(Of Token))
            _filePath = filePath
            _tokens = tokens
        End Sub

        ''' <summary>
        ''' Each top-level item must start with a word that opens a block; a stray '}' or '=' stops
        ''' the load.
        ''' </summary>
        Public Function ReadBlocks() As List(Of FhxBlock)
            Dim blocks As New List(Of FhxBlock)
            While _position < _tokens.Count
                Dim keyword As Token = _tokens(_position)
                If keyword.Kind = TokenKind.Close Then Throw Fail(_filePath, keyword.Line, "'}' closes no block")
                If keyword.Kind <> TokenKind.Word Then Throw Fail(_filePath, keyword.Line, $"unexpected '{keyword.Value}'")
                _position += 1
                blocks.Add(ReadBlock(keyword))
            End While
            Return blocks
        End Function

        ''' <summary>
        ''' The offset gives one token of lookahead. Past the end it answers False rather than
        ''' failing.
        ''' </summary>
        Private Function IsNext(kind As TokenKind, Optional offset As Integer = 0) As Boolean
            Return _position + offset < _tokens.Count AndAlso _tokens(_position + offset).Kind = kind
        End Function

        ''' <summary>
        ''' Reads the header attributes after the keyword, then the body.
        ''' </summary>
        Private Function ReadBlock(keyword As Token) As FhxBlock
            Dim block As New FhxBlock With {.Keyword = keyword.Value, .Line = keyword.Line}

            ' A header is a run of name = value pairs and ends at the first token that does not
            ' begin one. A repeated name keeps its last value.
            While IsNext(TokenKind.Word) AndAlso IsNext(TokenKind.Equal, 1)
                Dim name As Token = _tokens(_position)
                _position += 2
                block.Attributes(name.Value) = ReadValue(name)
            End While

            If Not IsNext(TokenKind.Open) Then
                ' The error cites the offending token's line, or the keyword's line when the input
                ' has run out.
                Dim line As Integer = If(_position < _tokens.Count, _tokens(_position).Line, keyword.Line)
                Throw Fail(_filePath, line, $"'{{' expected for block {keyword.Value}")
            End If
            _position += 1

            ReadBody(block, keyword)
            Return block
        End Function

        ''' <summary>
        ''' Reads properties and nested blocks up to the closing brace.
        ''' </summary>
        Private Sub ReadBody(block As FhxBlock, opening As Token)
            Do
                If _position >= _tokens.Count Then
                    ' An unclosed block is reported at the line of its keyword, since the end of
                    ' the input gives no useful line.
                    Throw Fail(_filePath, opening.Line, $"block {opening.Value} is never closed")
                End If

                Dim token As Token = _tokens(_position)
                _position += 1

                If token.Kind = TokenKind.Close Then Return
                If token.Kind <> TokenKind.Word Then Throw Fail(_filePath, token.Line, $"unexpected '{token.Value}'")

                ' A word with no '=' after it opens a nested block, and ReadBlock reads that
                ' block's own header.
                If Not IsNext(TokenKind.Equal) Then
                    block.Blocks.Add(ReadBlock(token))

                ElseIf IsNext(TokenKind.Open, 1) Then
                    _position += 2
                    Dim group As New FhxBlock With {.Keyword = token.Value, .Line = token.Line}
                    ReadBody(group, token)
                    block.Blocks.Add(group)

                Else
                    ' This skips the '='. A repeated property name keeps its last value.
                    _position += 1
                    block.Properties(token.Value) = ReadValue(token)
                End If
            Loop
        End Sub

        ''' <summary>
        ''' A value is exactly one word or quoted token. A '{', '}' or end of input there fails,
        ''' citing the line of the name.
        ''' </summary>
        Private Function ReadValue(name As Token) As String
            If IsNext(TokenKind.Word) OrElse IsNext(TokenKind.Quoted) Then
                _position += 1
                Return _tokens(_position - 1).Value
            End If
            Throw Fail(_filePath, name.Line, $"{name.Value} has no value")
        End Function
    End Class

End Module
