Imports System.IO
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media

''' <summary>
''' Provides extension methods for the <see cref="String"/> data type.
''' </summary>
Public Module StringExtensions

#Region " Private Fields "

    Private _DefaultFontSettings As New FontInfo(New FontFamily("Segoe UI"), 10)

#End Region

#Region " Properties "

    ''' <summary>
    ''' The default font configuration for always starting a font configuration and not relying on defaults.
    ''' </summary>
    Public Property DefaultFontSettings() As FontInfo
        Get
            ' Returns a fresh FontInfo so that callers who fill in its members, as
            ' RtfSetFormat does, do not change the stored default. Members that are objects,
            ' such as Family and BrushColor, still point to the same instances.
            Return New FontInfo() With {
              .Family = _DefaultFontSettings.Family,
              .Size = _DefaultFontSettings.Size,
              .BrushColor = _DefaultFontSettings.BrushColor,
              .Style = _DefaultFontSettings.Style,
              .Weight = _DefaultFontSettings.Weight,
              .Stretch = _DefaultFontSettings.Stretch
            }
        End Get
        Set(value As FontInfo)
            ' Stores the given instance itself, so later changes to that object change the
            ' default too. It must not be Nothing, because the getter reads its members.
            _DefaultFontSettings = value
        End Set
    End Property

#End Region

#Region " Extension Methods "

    ''' <summary>
    ''' Converts the given value to rich text and returns it.<br/>
    ''' If the given value is already in rich text format, it is returned as-is.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function ToRtfText(value As String) As String

        ' Empty or whitespace input gives Nothing here, whereas RtfToPlainText gives an empty
        ' string.
        If String.IsNullOrWhiteSpace(value) Then Return Nothing

        If value.IsRtfText Then
            Return value
        Else
            Return value.CreateFlowDoc(DefaultFontSettings).ConvertFlowDocToRtfText()
        End If

    End Function

    ''' <summary>
    ''' Returns the rich text converted into plain text.<br/>
    ''' Returns an empty string if the value is empty.
    ''' </summary>
    ''' <param name="rtfText">Source text for conversion.</param>
    <Runtime.CompilerServices.Extension()>
    Public Function RtfToPlainText(rtfText As String) As String

        If String.IsNullOrWhiteSpace(rtfText) Then
            Return ""
        ElseIf Not rtfText.IsRtfText Then
            ' Non-RTF text is returned unchanged and is not trimmed, unlike the converted
            ' path.
            Return rtfText
        Else
            Return rtfText.ConvertRtfTextToFlowDoc().RtfToPlainText()
        End If

    End Function

    ''' <summary>
    ''' Returns relevant text as rich text with the specified format.
    ''' </summary>
    ''' <param name="rtfText">Original formatted text in rich text format.</param>
    ''' <param name="fontSettings">Font settings to be set.</param>
    <Runtime.CompilerServices.Extension()>
    Public Function RtfSetFormat(rtfText As String, fontSettings As FontInfo) As String

        ' Nothing becomes an empty string, which produces RTF holding one empty paragraph.
        If rtfText Is Nothing Then rtfText = ""

        If fontSettings Is Nothing Then
            fontSettings = DefaultFontSettings
        Else
            ' Fills gaps in the caller's own FontInfo object, which this changes. A Size of 0
            ' counts as unset. Weight, Style and Stretch are used as given.
            If fontSettings.Family Is Nothing Then fontSettings.Family = DefaultFontSettings.Family
            If fontSettings.Size = 0 Then fontSettings.Size = DefaultFontSettings.Size
            If fontSettings.BrushColor Is Nothing Then fontSettings.BrushColor = DefaultFontSettings.BrushColor
        End If

        ' Any formatting in rtfText is discarded. Only its plain text is kept and rendered
        ' again with fontSettings.
        Return rtfText.RtfToPlainText().CreateFlowDoc(fontSettings).ConvertFlowDocToRtfText()

    End Function

    ''' <summary>
    ''' Returns the content of the document as plain text.<br/>
    ''' Returns null if the value is nothing.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function RtfToPlainText(flowDocument As FlowDocument) As String
        If flowDocument Is Nothing Then Return Nothing
        Dim rangeText As New TextRange(flowDocument.ContentStart, flowDocument.ContentEnd)
        ' Trim drops leading and trailing whitespace and line breaks, so blank lines at either
        ' end are lost.
        Return rangeText.Text.Trim()
    End Function

    ''' <summary>
    ''' Appends the RTF formatted content of <paramref name="sourceRtfText"/> to the string variable <paramref name="targetRtfText"/>.
    ''' </summary>
    ''' <param name="targetRtfText">Reference to the target RFT string to which content is to be appended.</param>
    ''' <param name="sourceRtfText">The source RTF content string from which the content is to be added.</param>
    <Runtime.CompilerServices.Extension()>
    Public Function AppendRtfText(ByRef targetRtfText As String, sourceRtfText As String) As String

        ' When the source is empty, the target is returned as it is and is not reassigned.
        If String.IsNullOrWhiteSpace(sourceRtfText) Then Return targetRtfText

        Dim targetFlowDoc As FlowDocument = targetRtfText.ConvertRtfTextToFlowDoc()

        ' The blocks are copied into a list first, so AddRange does not enumerate the source
        ' document's live Blocks collection while it moves them into another document.
        Dim sourceBlocks As List(Of Block) = sourceRtfText.ConvertRtfTextToFlowDoc.Blocks.ToList()

        ' An empty or null target still yields one empty paragraph. That paragraph is removed
        ' so the result does not start with a blank line.
        If String.IsNullOrWhiteSpace(targetRtfText.RtfToPlainText()) Then targetFlowDoc.Blocks.Clear()
        targetFlowDoc.Blocks.AddRange(sourceBlocks)

        ' The result is both written back through the ByRef argument and returned.
        targetRtfText = targetFlowDoc.ConvertFlowDocToRtfText()

        Return targetRtfText

    End Function

    ''' <summary>
    ''' Checks if the string is formatted as rich text.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function IsRtfText(value As String) As Boolean

        If String.IsNullOrWhiteSpace(value) Then Return False

        ' Only the "{\rtf" header is checked, case-insensitively. The rest of the content is
        ' not validated before it reaches TextRange.Load.
        Dim returnValue As Boolean = True
        returnValue = If(
    value.Length >= 5 AndAlso value.StartsWith("{\rtf", StringComparison.InvariantCultureIgnoreCase),
    returnValue, False)
        Return returnValue

    End Function

    ''' <summary>
    ''' Converts the given value to a <see cref="FlowDocument"/> and returns it.<br/>
    ''' If the given value is not formatted in .RTF rich text, the text created by this method will not be formatted.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function ConvertRtfTextToFlowDoc(value As String) As FlowDocument
        Dim returnValue As FlowDocument = CreateFlowDoc()
        If String.IsNullOrWhiteSpace(value) Then Return returnValue
        ' Non-RTF text is split into unformatted paragraphs using the default font.
        If Not value.IsRtfText Then Return value.CreateFlowDoc(Nothing)

        Dim textRange As New TextRange(returnValue.ContentStart, returnValue.ContentEnd)
        Using msRtfToConvert As New MemoryStream()
            Dim swMemoryStreamWriter As New StreamWriter(msRtfToConvert)
            swMemoryStreamWriter.Write(value)
            ' Flush before Seek so that all written text is in the stream when Load reads from
            ' position 0.
            swMemoryStreamWriter.Flush()
            msRtfToConvert.Seek(0, SeekOrigin.Begin)
            textRange.Load(msRtfToConvert, DataFormats.Rtf)
            ' Closing the writer also closes the memory stream, so this must stay after Load.
            swMemoryStreamWriter.Close()
        End Using

        Return returnValue
    End Function

    ''' <summary>
    ''' Converts the given <paramref name="value"/> to Rtf text and returns it.
    ''' </summary>
    ''' <param name="value">Value to be converted.</param>
    <Runtime.CompilerServices.Extension()>
    Public Function ConvertFlowDocToRtfText(value As FlowDocument) As String
        If value Is Nothing Then Return ""

        Dim textRange As New TextRange(value.ContentStart, value.ContentEnd)
        Dim returnValue As String = ""
        Using msRtfToConvert As New MemoryStream()
            textRange.Save(msRtfToConvert, DataFormats.Rtf)
            ' Save leaves the position at the end, so rewind before reading.
            msRtfToConvert.Seek(0, SeekOrigin.Begin)
            Dim stReader As New StreamReader(msRtfToConvert)
            returnValue = stReader.ReadToEnd()
        End Using
        Return returnValue
    End Function

    ''' <summary>
    ''' Creates <see cref="FlowDocument"/> and returns it.
    ''' </summary>
    Public Function CreateFlowDoc() As FlowDocument
        Return CreateFlowDoc(text:="", fontSettings:=Nothing)
    End Function

    ''' <summary>
    ''' Creates a <see cref="FlowDocument"/> based on the given <paramref name="text"/>.
    ''' </summary>
    ''' <param name="text">Text from which the document is to be created.</param>
    ''' <param name="fontSettings">Font configuration of text, may be null.</param>
    <Runtime.CompilerServices.Extension()>
    Private Function CreateFlowDoc(text As String, Optional fontSettings As FontInfo = Nothing) As FlowDocument
        If text Is Nothing Then text = ""
        If fontSettings Is Nothing Then fontSettings = DefaultFontSettings

        ' Removing CR lets both CRLF and LF split into lines, e.g. "a" CRLF "b" gives "a" and
        ' "b". A lone CR is dropped, which joins its two lines.
        text = text.Replace(ControlChars.Cr, "")

        ' Split always yields at least one element, so an empty text still gets one empty
        ' paragraph.
        Dim lines As String() = text.Split(ControlChars.Lf)
        ' The language follows the current UI culture, read each time a document is created.
        Dim returnValue As New FlowDocument With {
           .Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentUICulture.Name),
            .FontFamily = fontSettings.Family,
            .FontSize = fontSettings.SizeInPixels,
            .FontWeight = fontSettings.Weight,
            .FontStyle = fontSettings.Style,
            .FontStretch = fontSettings.Stretch,
            .Foreground = fontSettings.BrushColor,
            .TextAlignment = TextAlignment.Left
        }

        If lines.Length = 0 Then
            returnValue.Blocks.Add(CreateParagraph(text, fontSettings))
        Else
            For Each line As String In lines
                returnValue.Blocks.Add(CreateParagraph(line, fontSettings))
            Next

        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Creates a <see cref="Paragraph"/> based on the given <paramref name="text"/> and <paramref name="fontSettings"/>.
    ''' </summary>
    ''' <param name="text">Content of the paragraph.</param>
    ''' <param name="fontSettings">Font configuration of text.</param>
    Private Function CreateParagraph(text As String, fontSettings As FontInfo) As Paragraph
        ' The same font values are set on the run, the paragraph and the document, so each
        ' level carries them explicitly.
        Dim myRun As New Run(text) With {
            .Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentUICulture.Name),
            .FontFamily = fontSettings.Family,
            .FontSize = fontSettings.SizeInPixels,
            .FontWeight = fontSettings.Weight,
            .FontStyle = fontSettings.Style,
            .FontStretch = fontSettings.Stretch,
            .Foreground = fontSettings.BrushColor
        }
        Return New Paragraph(myRun) With {
            .Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentUICulture.Name),
            .FontFamily = fontSettings.Family,
            .FontSize = fontSettings.SizeInPixels,
            .FontWeight = fontSettings.Weight,
            .FontStyle = fontSettings.Style,
            .FontStretch = fontSettings.Stretch,
            .Foreground = fontSettings.BrushColor,
            .TextAlignment = TextAlignment.Left
        }
    End Function

#End Region

End Module
