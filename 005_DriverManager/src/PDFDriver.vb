Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf

''' <summary>
''' Writes a PDF summary of a driver: its vendor, device, revision and device type, then for each
''' kind of command (serial, IR, serial replies, tables, queries) that the revision has, the groups
''' and the commands with their syntax. The file is chosen through DriversGlobals.ShowSaveFileDialog.
''' </summary>
Public Class PDFDriver
    ''' <summary>
    ''' The margin is in PDF points and serves three roles: the left x of every line, the y where
    ''' each page starts, and the gap kept free at the bottom of the page.
    ''' </summary>
    Private Const MARGIN As Double = 50
    ''' <summary>
    ''' The document, the current page's graphics and the running y position are shared by
    ''' CreatePDFSummary, NewPage and WriteLine, so these members only work during one
    ''' CreatePDFSummary call.
    ''' </summary>
    Private _document As PdfDocument
    Private _graphics As XGraphics
    ''' <summary>
    ''' This is the top of the next line to draw, measured down from the top of the page.
    ''' </summary>
    Private _y As Double

    ''' <summary>
    ''' The steps run in this order: ask for the file name, set up fonts, build the pages line by
    ''' line, then save. Nothing is created before the user has picked a file.
    ''' </summary>
    Public Sub CreatePDFSummary(ByVal commandList As List(Of DriverData), ByVal deviceType As String,
                                ByVal vendor As Vendor, ByVal device As Device, ByVal revision As Revision,
                                ByVal hasCommandsSerial As Boolean, ByVal hasCommandsSerialReply As Boolean, ByVal hasCommandsIR As Boolean,
                                ByVal hasTables As Boolean, ByVal hasQueries As Boolean,
                                ByVal hasNonSharedCommandsSerial As Boolean, ByVal hasNonSharedCommandsSerialReply As Boolean, ByVal hasNonSharedCommandsIR As Boolean,
                                ByVal hasNonSharedTables As Boolean, ByVal hasNonSharedQueries As Boolean)
        ' Without a save dialog callback, or without a vendor, device or revision, the method
        ' returns with no file and no message.
        If DriversGlobals.ShowSaveFileDialog Is Nothing OrElse vendor Is Nothing OrElse device Is Nothing OrElse revision Is Nothing Then Return
        Dim fileName = DriversGlobals.ShowSaveFileDialog.Invoke(Environment.CurrentDirectory, DriverUtl.GetDriverFileName(vendor, device, revision), "pdf", "PDF Files (*.pdf)|*.pdf")
        ' A Nothing file name means the dialog was cancelled, so nothing is written.
        If fileName Is Nothing Then Return

        ' Indexed as TreeRoots: Serial, IR, Serial_Replies, Tables, Queries.
        Dim hasRoot() As Boolean = {hasCommandsSerial OrElse hasNonSharedCommandsSerial, hasCommandsIR OrElse hasNonSharedCommandsIR,
                                    hasCommandsSerialReply OrElse hasNonSharedCommandsSerialReply, hasTables OrElse hasNonSharedTables,
                                    hasQueries OrElse hasNonSharedQueries}
        ' On Windows the PlatformID names (Win32NT and so on) begin with "Win", so the resolver is
        ' installed only on other systems. It is installed only when none is set, because the
        ' setting is global to PDFsharp.
        If Not Environment.OSVersion.Platform.ToString().StartsWith("Win") AndAlso GlobalFontSettings.FontResolver Is Nothing Then
            GlobalFontSettings.FontResolver = New SystemFontResolver()
        End If
        _document = New PdfDocument()
        _document.Info.Title = vendor.GetName() & " " & device.GetName() & " " & revision.GetName()
        ' The first page must exist before WriteLine, because WriteLine draws on the graphics that
        ' NewPage creates.
        NewPage()
        WriteLine(_document.Info.Title, 16, True)
        WriteLine("Device type: " & deviceType, 10, False)
        WriteLine("Revision date: " & revision.CreationDate.ToString("yyyy-MM-dd"), 10, False)
        If commandList IsNot Nothing Then
            For Each root In commandList
                ' Each root's Index picks its flag in hasRoot. Roots whose index falls outside 0
                ' to 4, or whose shared and non-shared flags are both False, are skipped. For
                ' example, Index 3 prints only when hasTables or hasNonSharedTables is True.
                If root.Index < 0 OrElse root.Index >= hasRoot.Length OrElse Not hasRoot(root.Index) Then Continue For
                ' This adds 8 points of space above each root heading. It is not checked against
                ' the page bottom here; WriteLine's own check decides whether the heading starts a
                ' new page.
                _y += 8
                ' A root name such as "Serial_Replies" is printed as "Serial Replies".
                WriteLine(root.Name.Replace("_", " "), 13, True)
                ' Only children that report HasCommandGroup are printed, for groups here and for
                ' commands below.
                For Each group In root.Children.Where(Function(g) g.HasCommandGroup)
                    WriteLine(group.Name, 11, True)
                    For Each entry In group.Children.Where(Function(c) c.HasCommandGroup)
                        ' Commands are indented four spaces under their group, with the syntax
                        ' taken for this root's index.
                        WriteLine("    " & entry.Name & "    " & GetSyntax(entry.TreeNodeObject, root.Index), 9, False)
                    Next
                Next
            Next
        End If
        ' The last page's graphics are disposed before saving. Earlier pages' graphics are
        ' disposed by NewPage.
        _graphics.Dispose()
        _document.Save(fileName)
    End Sub

    ''' <summary>
    ''' The syntax of a command, a shared command for the given root, or a query.
    ''' </summary>
    Private Shared Function GetSyntax(ByVal item As Object, ByVal root As Integer) As String
        ' A shared command keeps a separate info object for each root, so the root decides which
        ' one supplies the syntax.
        Dim commandId = TryCast(item, CommandsTreeXml.CommandId)
        If commandId IsNot Nothing Then
            Select Case root
                Case TreeRoots.IR : item = commandId.CommandInfoIR
                Case TreeRoots.Serial_Replies : item = commandId.CommandInfoSerialReply
                Case TreeRoots.Queries : item = commandId.CommandInfoQuery
                ' Tables, and any other index, use the serial info.
                Case Else : item = commandId.CommandInfoSerial
            End Select
        End If
        ' A command prints its bytes in the editor's mixed form, and a query prints its query
        ' command text. Anything else, including a Nothing info, prints an empty syntax.
        If TypeOf item Is Command Then Return DriversGlobals.BytesVectorToMix(CType(item, Command).Bytes)
        If TypeOf item Is Query Then Return CType(item, Query).QueryCommand
        Return String.Empty
    End Function

    Private Sub NewPage()
        ' The previous page's graphics are released before drawing moves to the new page.
        If _graphics IsNot Nothing Then _graphics.Dispose()
        _graphics = XGraphics.FromPdfPage(_document.AddPage())
        _y = MARGIN
    End Sub

    Private Sub WriteLine(ByVal text As String, ByVal size As Double, ByVal bold As Boolean)
        Dim font As New XFont("Arial", size, If(bold, XFontStyleEx.Bold, XFontStyleEx.Regular))
        ' Each line takes 1.5 times its font size. A size 10 line takes 15 points, so on a page
        ' 842 points high a line at y 780 would end at 795, past 842 − 50 = 792, and starts a new
        ' page instead.
        If _y + size * 1.5 > _graphics.PageSize.Height - MARGIN Then NewPage()
        ' DrawString's y is the text baseline, so adding the size puts the glyphs below the
        ' current y rather than above it.
        _graphics.DrawString(text, font, XBrushes.Black, MARGIN, _y + size)
        _y += size * 1.5
    End Sub

    ''' <summary>
    ''' Away from Windows PDFsharp finds no fonts by itself: every face is served from the system's
    ''' DejaVu Sans.
    ''' </summary>
    Private Class SystemFontResolver
        Implements IFontResolver

        ''' <summary>
        ''' Face names from ResolveTypeface are joined to this folder with ".ttf" to make the file
        ''' path.
        ''' </summary>
        Private Const FONTS As String = "/usr/share/fonts/truetype/dejavu/"

        Public Function ResolveTypeface(familyName As String, isBold As Boolean, isItalic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            ' The family name and italic flag are ignored. Every request, including the "Arial"
            ' that WriteLine asks for, gets DejaVu Sans, and only boldness picks between the two
            ' faces.
            Return New FontResolverInfo(If(isBold, "DejaVuSans-Bold", "DejaVuSans"))
        End Function

        Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
            ' The font file is read on each call, and a missing file ends in the exception that
            ' File.ReadAllBytes throws.
            Return System.IO.File.ReadAllBytes(FONTS & faceName & ".ttf")
        End Function
    End Class
End Class
