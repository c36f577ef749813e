' Turns Markdown text into a stack of themed WPF elements, one per recognised block. RenderTo
' normalises the text, splits it into lines and moves a cursor through them. At each position it
' tries fenced code, ATX headings, rules, quotes, unordered lists, ordered lists and then
' paragraphs, in that order. Each block builder sends its text through BuildInlines, which scans
' character by character and recurses for nested emphasis. Plain characters collect in a buffer
' that FlushBuffer emits as entity-decoded Runs. Brushes are set as resource references, so
' colours follow resource changes, and failures are logged and fall back to plain text instead of
' being thrown.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports MeloongCore

Public Module ModPCLXMarkdown

    ' 正文字体，代码用等宽字体
    Private ReadOnly BodyFont As New FontFamily("Resources/#PCL English, Microsoft YaHei UI")
    ''' <summary>
    ''' Inline code runs and fenced blocks use this family list; WPF falls back to later families
    ''' for glyphs that earlier ones lack.
    ''' </summary>
    Private ReadOnly CodeFont As New FontFamily("Consolas, Cascadia Mono, Microsoft YaHei UI")

    ' 块级正则
    Private ReadOnly RegexHeading As New Regex("^\s{0,3}(#{1,6})\s+(.*?)(?:\s+#+)?\s*$")
    ''' <summary>
    ''' Needs three or more of one character (*, - or _), with optional spaces between them; "*-*"
    ''' mixes characters and does not match.
    ''' </summary>
    Private ReadOnly RegexHr As New Regex("^\s*(?:\*\s*){3,}$|^\s*(?:-\s*){3,}$|^\s*(?:_\s*){3,}$")
    ''' <summary>
    ''' Leading indentation is ignored, so indented sub-items are added to the same flat list as
    ''' their parents.
    ''' </summary>
    Private ReadOnly RegexUnordered As New Regex("^\s*[-*+]\s+(.*)$")
    ''' <summary>
    ''' The limit of 1 to 9 digits keeps the later Integer.Parse within Int32 range; both "1." and
    ''' "1)" are accepted.
    ''' </summary>
    Private ReadOnly RegexOrdered As New Regex("^\s*(\d{1,9})[.)]\s+(.*)$")
    ''' <summary>
    ''' Anchored with ^ and matched against the text from the current position. The destination may
    ''' not contain ")", whitespace or "&gt;", and an optional quoted title is matched but
    ''' discarded: "[x](y "t")" gives label x and URL y.
    ''' </summary>
    Private ReadOnly RegexLink As New Regex("^\[([^\]]*)\]\(\s*<?([^)\s>]+)>?(?:\s+""[^""]*"")?\s*\)")
    ''' <summary>
    ''' Unlike RegexLink, this pattern has no title part, so "![a](b "t")" fails here. The "!" is
    ''' then buffered as text and the "[...]" is parsed as an ordinary link.
    ''' </summary>
    Private ReadOnly RegexImage As New Regex("^!\[([^\]]*)\]\(\s*<?([^)\s>]+)>?\s*\)")

    ''' <summary>
    ''' 将 Markdown 文本渲染为 WPF 控件树（返回容器）。
    ''' 任何异常都会降级返回可读纯文本，绝不抛出。
    ''' </summary>
    Public Function Render(Markdown As String) As FrameworkElement
        ' RenderTo writes into a fresh panel; if anything here throws, a lone wrapping TextBlock
        ' with the raw text is returned instead of the panel.
        Try
            Dim Container As New StackPanel With {.HorizontalAlignment = HorizontalAlignment.Stretch}
            RenderTo(Container, Markdown)
            Return Container
        Catch ex As Exception
            Logger.Warn(ex, "Markdown 渲染失败，已降级为纯文本", LogBehavior.ToastIfDebug)
            Dim Fallback As New TextBlock With {
                .Text = If(Markdown, ""),
                .TextWrapping = TextWrapping.Wrap,
                .FontSize = 13,
                .LineHeight = 20
            }
            Fallback.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrush1")
            Return Fallback
        End Try
    End Function

    ''' <summary>将 Markdown 渲染到指定容器。</summary>
    Public Sub RenderTo(Target As Panel, Markdown As String)
        ' A null target renders nothing, not even the plain-text fallback.
        If Target Is Nothing Then Exit Sub
        Try
            ' CRLF is replaced before lone CR so that it becomes one break, not two. Tabs become
            ' four spaces, so a tab-indented "#" line exceeds the three-space heading indent and
            ' is no longer a heading.
            Dim Source As String = If(Markdown, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbTab, "    ")
            Dim Lines = Source.Split(vbLf)
            Dim I As Integer = 0
            While I < Lines.Length
                Try
                    Dim Line As String = Lines(I)
                    Dim Trimmed As String = Line.Trim

                    ' Blank lines only separate blocks and produce no element.
                    If Trimmed = "" Then
                        I += 1
                        Continue While
                    End If

                    ' 围栏代码块
                    If Trimmed.StartsWith("```") Then
                        ' Text after the opening backticks is the language label. The body lines
                        ' are copied untrimmed and are not parsed as Markdown.
                        Dim Lang As String = Trimmed.Substring(3).Trim
                        Dim CodeBuilder As New StringBuilder
                        Dim J As Integer = I + 1
                        ' The fence closes on any line whose trimmed text starts with three
                        ' backticks. An unclosed fence takes the rest of the document, and I = J +
                        ' 1 then ends the loop.
                        While J < Lines.Length AndAlso Not Lines(J).Trim.StartsWith("```")
                            CodeBuilder.AppendLine(Lines(J))
                            J += 1
                        End While
                        ' TrimEnd drops the newline that AppendLine adds after the last line.
                        AddCodeBlock(Target, CodeBuilder.ToString.TrimEnd, Lang)
                        I = J + 1
                        Continue While
                    End If

                    ' ATX 标题
                    Dim HeadingMatch = RegexHeading.Match(Line)
                    If HeadingMatch.Success Then
                        AddHeading(Target, HeadingMatch.Groups(1).Value.Length, HeadingMatch.Groups(2).Value)
                        I += 1
                        Continue While
                    End If

                    ' 水平分隔线
                    If RegexHr.IsMatch(Trimmed) Then
                        Dim Rule As New Border With {.Height = GetWPFSize(1), .Margin = New Thickness(0, 10, 0, 14)}
                        Rule.SetResourceReference(Border.BackgroundProperty, "ColorBrushGray6")
                        Target.Children.Add(Rule)
                        I += 1
                        Continue While
                    End If

                    ' 引用块
                    If Line.TrimStart.StartsWith(">") Then
                        Dim QuoteLines As New List(Of String)
                        Dim J As Integer = I
                        While J < Lines.Length AndAlso Lines(J).TrimStart.StartsWith(">")
                            Dim QLine As String = Lines(J).TrimStart.Substring(1)
                            If QLine.StartsWith(" ") Then QLine = QLine.Substring(1)
                            QuoteLines.Add(QLine)
                            J += 1
                        End While
                        AddBlockquote(Target, QuoteLines)
                        I = J
                        Continue While
                    End If

                    ' 无序列表
                    If RegexUnordered.IsMatch(Line) Then
                        Dim Items As New List(Of String)
                        Dim J As Integer = I
                        While J < Lines.Length AndAlso RegexUnordered.IsMatch(Lines(J))
                            Items.Add(RegexUnordered.Match(Lines(J)).Groups(1).Value)
                            J += 1
                        End While
                        AddList(Target, Items, False, 1)
                        I = J
                        Continue While
                    End If

                    ' 有序列表
                    If RegexOrdered.IsMatch(Line) Then
                        Dim Items As New List(Of String)
                        ' Only the first item's number is used, and the rest are renumbered in
                        ' sequence: "3. a" followed by "7. b" renders as 3. and 4.
                        Dim StartNumber As Integer = Integer.Parse(RegexOrdered.Match(Line).Groups(1).Value)
                        Dim J As Integer = I
                        While J < Lines.Length AndAlso RegexOrdered.IsMatch(Lines(J))
                            Items.Add(RegexOrdered.Match(Lines(J)).Groups(2).Value)
                            J += 1
                        End While
                        AddList(Target, Items, True, StartNumber)
                        I = J
                        Continue While
                    End If

                    ' 段落：连续普通行合并
                    Dim Paragraph As New List(Of String)
                    Dim K As Integer = I
                    While K < Lines.Length
                        Dim PLine As String = Lines(K)
                        Dim PTrim As String = PLine.Trim
                        If PTrim = "" OrElse PTrim.StartsWith("```") OrElse
                                RegexHeading.IsMatch(PLine) OrElse RegexHr.IsMatch(PTrim) OrElse
                                PLine.TrimStart.StartsWith(">") OrElse
                                RegexUnordered.IsMatch(PLine) OrElse RegexOrdered.IsMatch(PLine) Then
                            Exit While
                        End If
                        Paragraph.Add(PTrim)
                        K += 1
                    End While
                    ' If nothing was collected, the current line is used alone and the cursor
                    ' moves one step, so the loop cannot stall.
                    If Paragraph.Count = 0 Then
                        Paragraph.Add(Trimmed)
                        K = I + 1
                    End If
                    AddParagraph(Target, String.Join(" ", Paragraph))
                    I = K
                Catch ex As Exception
                    Logger.Warn(ex, "Markdown 单行渲染失败，已跳过该行", LogBehavior.ToastIfDebug)
                    I += 1
                End Try
            End While
        Catch ex As Exception
            ' Any element already added stays, and the raw text is appended after it. The inner
            ' empty catch swallows any failure of this fallback.
            Logger.Warn(ex, "Markdown 渲染失败", LogBehavior.ToastIfDebug)
            ' 整体失败时，尽量把原文放进去兜底
            Try
                Dim Fallback As New TextBlock With {
                    .Text = If(Markdown, ""),
                    .TextWrapping = TextWrapping.Wrap,
                    .FontSize = 13,
                    .LineHeight = 20
                }
                Fallback.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrush1")
                Target.Children.Add(Fallback)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>构建一段内容的行内集合。</summary>
    Public Function BuildInlines(Text As String) As List(Of Inline)
        ' A null or empty input returns an empty list. The order of checks matters: escapes come
        ' first, images before links so "![" is not read as "!" plus a link, and bold before
        ' italic so "**" is not read as two italic markers.
        Dim Result As New List(Of Inline)
        If String.IsNullOrEmpty(Text) Then Return Result
        Try
            Dim Buffer As New StringBuilder
            Dim I As Integer = 0
            While I < Text.Length
                Dim C = Text(I)

                ' 反斜杠转义
                If C = "\"c AndAlso I + 1 < Text.Length AndAlso "\*_`[]()#+-.!~>{}|".IndexOf(Text(I + 1)) >= 0 Then
                    Buffer.Append(Text(I + 1))
                    I += 2
                    Continue While
                End If

                ' 行内图片
                If C = "!"c AndAlso I + 1 < Text.Length AndAlso Text(I + 1) = "["c Then
                    Dim ImageMatch = RegexImage.Match(Text.Substring(I))
                    If ImageMatch.Success Then
                        FlushBuffer(Buffer, Result)
                        Dim AltText = ImageMatch.Groups(1).Value
                        ' The image is shown as a link with a fixed prefix and its alt text, or a
                        ' fixed default label when the alt text is empty; no picture is loaded.
                        Result.Add(BuildLink($"［图片］{If(String.IsNullOrEmpty(AltText), "查看", AltText)}", ImageMatch.Groups(2).Value))
                        I += ImageMatch.Length
                        Continue While
                    End If
                End If

                ' 行内链接
                If C = "["c Then
                    Dim LinkMatch = RegexLink.Match(Text.Substring(I))
                    If LinkMatch.Success Then
                        FlushBuffer(Buffer, Result)
                        Dim LinkText = LinkMatch.Groups(1).Value
                        ' An empty label shows the URL itself as the link text.
                        If String.IsNullOrEmpty(LinkText) Then LinkText = LinkMatch.Groups(2).Value
                        Result.Add(BuildLink(LinkText, LinkMatch.Groups(2).Value))
                        I += LinkMatch.Length
                        Continue While
                    End If
                End If

                ' 行内代码（反引号）
                If C = "`"c Then
                    ' The closing delimiter is the next backtick run at least as long as the
                    ' opening one. In "``a`b``" the single inner backtick is skipped, giving the
                    ' code text "a`b". The contents are neither parsed nor entity-decoded.
                    Dim RunLength As Integer = CountRun(Text, I, "`"c)
                    Dim Closing As Integer = FindRun(Text, I + RunLength, "`"c, RunLength)
                    ' FindRun returns -1 when no closing run exists; the backtick then goes to the
                    ' buffer, and the next position is tried as a shorter run.
                    If Closing > 0 Then
                        FlushBuffer(Buffer, Result)
                        Dim CodeText = Text.Substring(I + RunLength, Closing - I - RunLength)
                        Dim CodeRun As New Run(CodeText) With {.FontFamily = CodeFont, .FontSize = 12.5}
                        CodeRun.SetResourceReference(TextElement.ForegroundProperty, "ColorBrush2")
                        CodeRun.SetResourceReference(TextElement.BackgroundProperty, "ColorBrushGray7")
                        Result.Add(CodeRun)
                        I = Closing + RunLength
                        Continue While
                    End If
                End If

                ' 删除线 ~~
                If C = "~"c AndAlso I + 1 < Text.Length AndAlso Text(I + 1) = "~"c Then
                    ' The content must be non-empty, so "~~~~" stays literal. The first "~~" after
                    ' the opener closes the span, and its inner text is parsed recursively.
                    Dim Closing As Integer = Text.IndexOf("~~", I + 2, StringComparison.Ordinal)
                    If Closing > I + 2 Then
                        FlushBuffer(Buffer, Result)
                        Dim Strike As New Span With {.TextDecorations = TextDecorations.Strikethrough}
                        AddInlinesTo(Strike.Inlines, Text.Substring(I + 2, Closing - I - 2))
                        Result.Add(Strike)
                        I = Closing + 2
                        Continue While
                    End If
                End If

                ' 粗体 ** 或 __
                If C = "*"c OrElse C = "_"c Then
                    ' Same rules as strikethrough: the first matching doubled marker closes the
                    ' span, and empty content stays literal.
                    If I + 1 < Text.Length AndAlso Text(I + 1) = C Then
                        Dim Marker As String = New String(C, 2)
                        Dim Closing As Integer = Text.IndexOf(Marker, I + 2, StringComparison.Ordinal)
                        If Closing > I + 2 Then
                            FlushBuffer(Buffer, Result)
                            Dim Bold As New Bold
                            AddInlinesTo(Bold.Inlines, Text.Substring(I + 2, Closing - I - 2))
                            Result.Add(Bold)
                            I = Closing + 2
                            Continue While
                        End If
                    End If
                End If

                ' 斜体 * 或 _（_ 仅在非单词内部生效）
                If C = "*"c OrElse C = "_"c Then
                    ' An underscore cannot open italic when the previous character is a letter,
                    ' digit or underscore, so snake_case_name stays literal. "*" has no such rule:
                    ' "2*3*4" gives an italic "3".
                    Dim PrevWordBound As Boolean = (I > 0 AndAlso (Char.IsLetterOrDigit(Text(I - 1)) OrElse Text(I - 1) = "_"c))
                    Dim Closing As Integer = Text.IndexOf(C, I + 1)
                    If Not (C = "_"c AndAlso PrevWordBound) AndAlso Closing > I + 1 Then
                        Dim Inner = Text.Substring(I + 1, Closing - I - 1)
                        ' The inner text must be non-blank and must not start with a space. In "a
                        ' * b * c" the inner text " b " starts with a space, so the text stays
                        ' literal.
                        If Inner.Trim() <> "" AndAlso Not Inner.StartsWith(" ") Then
                            FlushBuffer(Buffer, Result)
                            Dim Italic As New Italic
                            AddInlinesTo(Italic.Inlines, Inner)
                            Result.Add(Italic)
                            I = Closing + 1
                            Continue While
                        End If
                    End If
                End If

                ' Any character that did not start markup is kept as plain text.
                Buffer.Append(C)
                I += 1
            End While
            FlushBuffer(Buffer, Result)
        Catch ex As Exception
            Logger.Warn(ex, "Markdown 行内渲染失败", LogBehavior.ToastIfDebug)
            ' On failure, any partial result is discarded and the whole text becomes one plain
            ' Run, without the body font and without entity decoding.
            Result.Clear()
            Result.Add(New Run(Text))
        End Try
        Return Result
    End Function

    ''' <summary>将行内元素追加到现有 InlineCollection。</summary>
    Public Sub AddInlinesTo(Target As InlineCollection, Text As String)
        ' A null collection is ignored. Nested markup recurses into BuildInlines through this
        ' method.
        If Target Is Nothing Then Exit Sub
        For Each Item In BuildInlines(Text)
            Target.Add(Item)
        Next
    End Sub

    ' ------------------------------ 块级构建 ------------------------------

    Private Sub AddHeading(Target As Panel, Level As Integer, Text As String)
        ' Levels 1 to 6 map to these sizes, and the clamp keeps the index in range for any level.
        ' Levels 1 and 2 also get a larger top margin and a different foreground brush.
        Dim FontSizes As Double() = {22, 19, 17, 15.5, 14.5, 13.5}
        Dim Size As Double = FontSizes(Math.Max(0, Math.Min(5, Level - 1)))
        Dim Title As New TextBlock With {
            .FontSize = Size,
            .FontWeight = FontWeights.Bold,
            .TextWrapping = TextWrapping.Wrap,
            .LineHeight = Size * 1.45,
            .Margin = New Thickness(0, If(Level <= 2, 16, 12), 0, 7)
        }
        Title.SetResourceReference(TextBlock.ForegroundProperty, If(Level <= 2, "ColorBrush2", "ColorBrush1"))
        AddInlinesTo(Title.Inlines, Text)
        Target.Children.Add(Title)
    End Sub

    ''' <summary>
    ''' Paragraphs are spaced only by their bottom margin.
    ''' </summary>
    Private Sub AddParagraph(Target As Panel, Text As String)
        Dim ParagraphText As New TextBlock With {
            .FontSize = 13,
            .TextWrapping = TextWrapping.Wrap,
            .LineHeight = 21,
            .Margin = New Thickness(0, 0, 0, 10)
        }
        ParagraphText.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrush1")
        AddInlinesTo(ParagraphText.Inlines, Text)
        Target.Children.Add(ParagraphText)
    End Sub

    ''' <summary>
    ''' The code is shown as plain wrapping text in the code font, with no highlighting. An
    ''' upper-cased language label is added only when the fence named a language.
    ''' </summary>
    Private Sub AddCodeBlock(Target As Panel, Code As String, Lang As String)
        Dim Box As New Border With {
            .CornerRadius = New CornerRadius(4),
            .BorderThickness = New Thickness(1),
            .Padding = New Thickness(12, 10, 12, 10),
            .Margin = New Thickness(0, 3, 0, 12),
            .HorizontalAlignment = HorizontalAlignment.Stretch
        }
        Box.SetResourceReference(Border.BackgroundProperty, "ColorBrushGray8")
        Box.SetResourceReference(Border.BorderBrushProperty, "ColorBrushGray6")

        Dim InnerPanel As New StackPanel
        If Not String.IsNullOrEmpty(Lang) Then
            Dim LangLabel As New TextBlock With {
                .Text = Lang.ToUpperInvariant,
                .FontSize = 10.5,
                .Margin = New Thickness(0, 0, 0, 5),
                .Opacity = 0.65
            }
            LangLabel.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrushGray2")
            InnerPanel.Children.Add(LangLabel)
        End If
        Dim CodeBlock As New TextBlock With {
            .Text = If(Code, ""),
            .FontFamily = CodeFont,
            .FontSize = 12.5,
            .LineHeight = 19,
            .TextWrapping = TextWrapping.Wrap
        }
        CodeBlock.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrushGray1")
        InnerPanel.Children.Add(CodeBlock)
        Box.Child = InnerPanel
        Target.Children.Add(Box)
    End Sub

    ''' <summary>
    ''' Source lines are joined with LineBreaks, so each one keeps its own line, unlike paragraphs.
    ''' Each line is parsed separately, so emphasis cannot span lines.
    ''' </summary>
    Private Sub AddBlockquote(Target As Panel, Lines As List(Of String))
        Dim Quote As New Border With {
            .BorderThickness = New Thickness(3, 0, 0, 0),
            .Padding = New Thickness(12, 8, 10, 8),
            .Margin = New Thickness(0, 2, 0, 12),
            .CornerRadius = New CornerRadius(0, 4, 4, 0)
        }
        Quote.SetResourceReference(Border.BorderBrushProperty, "ColorBrush4")
        Quote.SetResourceReference(Border.BackgroundProperty, "ColorBrushGray8")
        Dim Text As New TextBlock With {
            .FontSize = 13,
            .TextWrapping = TextWrapping.Wrap,
            .LineHeight = 21
        }
        Text.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrushGray2")
        For I = 0 To Lines.Count - 1
            If I > 0 Then Text.Inlines.Add(New LineBreak)
            AddInlinesTo(Text.Inlines, Lines(I))
        Next
        Quote.Child = Text
        Target.Children.Add(Quote)
    End Sub

    Private Sub AddList(Target As Panel, Items As List(Of String), Ordered As Boolean, StartNumber As Integer)
        Dim ListPanel As New StackPanel With {.Margin = New Thickness(0, 2, 0, 10)}
        For I = 0 To Items.Count - 1
            Dim Row As New Grid With {.Margin = New Thickness(0, 2, 0, 2)}
            Row.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
            Row.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
            Dim Bullet As New TextBlock With {
                .Text = If(Ordered, (StartNumber + I).ToString & ".", "•"),
                .FontSize = 13,
                .LineHeight = 21,
                .Margin = New Thickness(2, 0, 8, 0),
                .VerticalAlignment = VerticalAlignment.Top
            }
            Bullet.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrushGray2")
            Dim Content As New TextBlock With {
                .FontSize = 13,
                .TextWrapping = TextWrapping.Wrap,
                .LineHeight = 21
            }
            Content.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrush1")
            AddInlinesTo(Content.Inlines, Items(I))
            Grid.SetColumn(Bullet, 0)
            Grid.SetColumn(Content, 1)
            Row.Children.Add(Bullet)
            Row.Children.Add(Content)
            ListPanel.Children.Add(Row)
        Next
        Target.Children.Add(ListPanel)
    End Sub

    ' ------------------------------ 行内辅助 ------------------------------

    Private Sub FlushBuffer(Buffer As StringBuilder, Target As List(Of Inline))
        ' Skipping an empty buffer avoids empty Runs between adjacent markup.
        If Buffer Is Nothing OrElse Buffer.Length = 0 Then Exit Sub
        ' Entities are decoded only here and in link labels, after markup parsing. An encoded
        ' "&lt;" therefore never acts as syntax.
        Target.Add(New Run(DecodeEntities(Buffer.ToString())) With {.FontFamily = BodyFont})
        Buffer.Clear()
    End Sub

    ''' <summary>
    ''' The tooltip shows the raw URL. A click marks the event handled and passes the captured URL
    ''' to OpenWebsite, and any exception is logged rather than raised.
    ''' </summary>
    Private Function BuildLink(Display As String, Url As String) As Hyperlink
        Dim Link As New Hyperlink
        Link.Inlines.Add(New Run(DecodeEntities(Display)) With {.FontFamily = BodyFont})
        Link.SetResourceReference(TextElement.ForegroundProperty, "ColorBrush3")
        Link.Cursor = Input.Cursors.Hand
        Link.ToolTip = Url
        AddHandler Link.Click, Sub(sender, e)
                                   Try
                                       e.Handled = True
                                       OpenWebsite(Url)
                                   Catch ex As Exception
                                       Logger.Warn(ex, "打开 Markdown 链接失败", LogBehavior.ToastIfDebug)
                                   End Try
                               End Sub
        Return Link
    End Function

    Private Function DecodeEntities(Text As String) As String
        ' Text without "&" is returned as is. Only these five entity forms are decoded, and any
        ' other entity stays literal.
        If String.IsNullOrEmpty(Text) OrElse Text.IndexOf("&"c) < 0 Then Return Text
        Try
            ' "&amp;" is replaced last so that "&amp;lt;" becomes "&lt;" rather than "<".
            Return Text.Replace("&lt;", "<").Replace("&gt;", ">").Replace("&quot;", """").Replace("&#39;", "'").Replace("&amp;", "&")
        Catch
            Return Text
        End Try
    End Function

    ''' <summary>
    ''' Counts the run of C starting at Start. Math.Max(1, …) means callers always advance by at
    ''' least one position.
    ''' </summary>
    Private Function CountRun(Text As String, Start As Integer, C As Char) As Integer
        Dim Length As Integer = 0
        While Start + Length < Text.Length AndAlso Text(Start + Length) = C
            Length += 1
        End While
        Return Math.Max(1, Length)
    End Function

    ''' <summary>
    ''' Runs shorter than RunLength are skipped as a whole. The start index of the first run of at
    ''' least RunLength is returned, or -1 when none exists.
    ''' </summary>
    Private Function FindRun(Text As String, Start As Integer, C As Char, RunLength As Integer) As Integer
        Dim I As Integer = Start
        While I < Text.Length
            If Text(I) = C Then
                Dim L = CountRun(Text, I, C)
                If L >= RunLength Then Return I
                I += L
            Else
                I += 1
            End If
        End While
        Return -1
    End Function

End Module
