' Renders form layouts described by XML nodes into bitmaps, and pushes JSON to each company
' configured for Mercos. MEDelClasses reads the WebAPI table and sends one HTTP PUT per company
' with that company's decoded tokens, stopping at the first exception or lost connection.
' XML_BITMAP draws the layout on a whole-form canvas. XML_BITMAP_BOX draws the same kinds of
' control on a canvas whose origin is a box's left and top. Both read colours through GetColor and
' draw rounded borders through DrawRoundedRectangle. buttonBorderRadius clips a control to a
' rounded region.
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Xml
Imports System.Text
Imports System.Drawing.Drawing2D

Module Integracao
    'Utilizados no PDV externo
    Public Function MEDelClasses(ByVal finalurl As String, ByVal JSon As String) As Boolean
        Dim tipourl As New Mercos.MEURLs
        Dim retmercos As New HttpResponseMessage
        ' One client serves all companies, so its default headers are rebuilt for each row.
        Dim httpmer As New HttpClient

        Dim tbl As DataTable
        Dim cMens As String = ""
        Dim MainString As String = ""
        ' Starts as True, so when no company qualifies the function returns True without sending
        ' anything.
        Dim Entregue As Boolean = True

        ' Only companies whose Mercos app (IntAPI, WebAPI) has both tokens and the URL take part.
        ' Columns are read by position below: 0 number, 1 company token, 2 application token, 3 base URL.
        tbl = AUTIOSQL.RetDataTable("Select PVendaNr,CToken TokenMercos,AToken AppMercos,URL URLMercos From WebAPI Where Aplicacao='Mercos' And not IsNull(CToken,'')='' and not IsNull(AToken,'')='' and not IsNull(URL,'')='' Order By PVendaNr", Nothing, Nothing, 1, False, False)
        AGEDeclares.Mula.var = ""
        ' Shows the target path in the main MDI form while the requests run.
        My.Forms.AGEMDI.CallFunctions.Text = finalurl

        MainString = AGEDeclares.Mula.var
        For Each row As DataRow In tbl.Rows
            ' Without a web connection the loop ends at once, so companies after this row are not
            ' attempted.
            If AUTIOSQL.WebConnection(False) Then
                AGEDeclares.Mula.var = MainString
                ' Clearing first stops the previous company's tokens from going out with this
                ' company's request.
                httpmer.DefaultRequestHeaders.Clear()
                httpmer.DefaultRequestHeaders.Add("cache-control", "no-cache")
                httpmer.DefaultRequestHeaders.Add("ApplicationToken", AUTIOSQL.DeCodpwds(row(2))) ''vai pegar listado da empresa e vamos ver

                AGEDeclares.Mula.var = MainString
                httpmer.DefaultRequestHeaders.Add("CompanyToken", AUTIOSQL.DeCodpwds(row(1)))

                Try
                    ' The base URL and finalurl are joined with nothing in between, so one of them
                    ' must carry the path separator. Reading .Result blocks the calling thread
                    ' until the response arrives.
                    retmercos = httpmer.PutAsync(row(3) & finalurl, New StringContent(JSon, Encoding.UTF8, "application/json")).Result
                    ' A refused request is reported and marks the result False, but the loop still
                    ' goes on to the next company.
                    If retmercos.IsSuccessStatusCode = False Then
                        Dim retorno As Integer = JsonConvert.DeserializeObject(retmercos.StatusCode)
                        MessageBox.Show(String.Format("{0} - {1}", retorno, retmercos.ReasonPhrase), "Atualização Mercos - Empresa.: " & row(0))
                        Entregue = False
                    End If
                    retmercos.Dispose()
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "Atualização Mercos - Empresa.: " & row(0))
                    Entregue = False
                    Exit For
                End Try
            Else
                Entregue = False
                Exit For
            End If
        Next
        MainString = ""
        tbl.Clear()
        tbl = Nothing
        httpmer.Dispose()
        ' The cursor is set back to the default whatever cursor the caller had shown.
        Cursor.Current = Cursors.Default
        ' Returns False after a refused or failed request or a lost connection.
        Return Entregue
    End Function
    ''' <summary>
    ''' Draws a form image of nWidth by nHeight. It has an outer frame, a header band HHeader pixels
    ''' high with a gradient fill and a double rule, and one frame or fill per node according to its
    ''' vbtype. The caller owns and must dispose the bitmap, and the Nodes list comes back emptied.
    ''' </summary>
    Public Function XML_BITMAP(ByVal Nodes As List(Of Xml.XmlNode), ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal DefFore As System.Drawing.Color, ByVal DefBack As System.Drawing.Color, ByVal HHeader As Integer) As System.Drawing.Bitmap
        Dim IMG As New Bitmap(nWidth, nHeight, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        Dim gfx As Graphics = Graphics.FromImage(IMG)
        Dim NodeColors() As System.Drawing.Color = {DefFore, DefBack}
        Dim nborderSize As Integer = 1
        ' One is taken off the width and height because DrawRectangle covers one more pixel than
        ' the size it is given, so the frame ends on the last pixel row and column.
        Dim MainRectanglesz As Rectangle = New Rectangle(0, 0, nWidth - 1, nHeight - 1)
        Dim KeyedBorderPen As Pen = New Pen(DefFore, 1)
        gfx.DrawRectangle(KeyedBorderPen, MainRectanglesz)
        ' Two rules two pixels apart mark the bottom of the header.
        gfx.DrawLine(KeyedBorderPen, New Point(1, HHeader), New Point(nWidth - 2, HHeader))
        gfx.DrawLine(KeyedBorderPen, New Point(1, HHeader + 2), New Point(nWidth - 2, HHeader + 2))
        ' The gradient fills the header between the frame and the first rule, from DefBack at the
        ' top to DefFore at the bottom.
        Dim SystemRectang = New System.Drawing.Rectangle(1, 1, nWidth - 2, HHeader - 1)
        Dim linearGradientBC As New System.Drawing.Drawing2D.LinearGradientBrush(SystemRectang, _
                    DefBack, DefFore, Drawing2D.LinearGradientMode.Vertical)
        gfx.FillRectangle(linearGradientBC, SystemRectang)
        For Each oNode As Xml.XmlNode In Nodes
            ' Every node must have border, left, top, width, height and vbtype attributes. Their
            ' text is converted to numbers, so values that do not parse throw.
            Dim nborder As Integer = CType(oNode.Attributes("border").Value, Integer)
            ' The node's area is widened: left 10, top 20, width 100, height 18 gives (8, 19, 102,
            ' 19).
            SystemRectang = New System.Drawing.Rectangle(oNode.Attributes("left").Value - 2, _
                                   CType(oNode.Attributes("top").Value, Double) - 1, CType(oNode.Attributes("width").Value, Double) + 2, _
                                   CType(oNode.Attributes("height").Value, Double) + 1)
            ' Matching ignores case. A vbtype that matches no case draws nothing.
            Select Case oNode.Attributes("vbtype").InnerText.ToString.ToLower
                Case "string", "double", "decimal", "integer", "date", "datetime", "keyconta"
                    ' Input controls default to a black border on a white fill when the node has
                    ' no colours.
                    NodeColors = GetColor(oNode, Color.Black, Color.White, "bordercolor")
                    Dim MainRectanglesz2 = New Rectangle(SystemRectang.Left - 1, SystemRectang.Top - 1, _
                                                 SystemRectang.Width + 1, _
                                                 SystemRectang.Height + 1)
                    ' Each time the pen changes colour the old pen is disposed, so only one pen is
                    ' alive when the method ends.
                    KeyedBorderPen.Dispose()
                    KeyedBorderPen = New Pen(NodeColors(0), 1)
                    Dim newgray As New SolidBrush(NodeColors(1))
                    ' The fill covers the node's area, and the border is then drawn one pixel
                    ' outside it. For the example above the border is (7, 18, 103, 20).
                    gfx.FillRectangle(newgray, SystemRectang)
                    newgray.Dispose()
                    gfx.DrawRectangle(KeyedBorderPen, MainRectanglesz2)
                Case "label"
                    ' A label with border 0 or a negative border gets nothing drawn.
                    Select Case nborder
                        Case 1
                            NodeColors = GetColor(oNode, DefFore, DefBack, "bordercolor")
                            Dim newrectangle = New System.Drawing.Rectangle(SystemRectang.Left - 1, SystemRectang.Top - 1, _
                                                 SystemRectang.Width + 1, _
                                                 SystemRectang.Height + 1)
                            KeyedBorderPen.Dispose()
                            KeyedBorderPen = New Pen(NodeColors(0), 1)
                            gfx.DrawRectangle(KeyedBorderPen, newrectangle)
                        Case Is >= 2
                            NodeColors = GetColor(oNode, DefFore, DefBack, "foregradi")
                            linearGradientBC.Dispose()
                            ' The fill goes from the first foregradi colour to the node's
                            ' backcolor along a 3-degree angle, scaled to the rectangle.
                            linearGradientBC = New LinearGradientBrush(SystemRectang, NodeColors(0), NodeColors(1), 3, True)
                            gfx.FillRectangle(linearGradientBC, SystemRectang)
                            ' Reads bordercolor directly, so labels with border 2 or more need
                            ' that attribute even when it is empty. An empty value means no
                            ' outline is drawn.
                            If oNode.Attributes("bordercolor").InnerText <> "" Then
                                NodeColors = GetColor(oNode, DefFore, DefBack, "bordercolor")
                                Dim MainRectanglesz2 = New Rectangle(SystemRectang.Left - 1, SystemRectang.Top - 1, _
                                                             SystemRectang.Width + 1, _
                                                             SystemRectang.Height + 1)
                                KeyedBorderPen.Dispose()
                                KeyedBorderPen = New Pen(NodeColors(0), 1)
                                ' Border 2 gives a square outline. A larger value gives a rounded
                                ' outline with that value as the corner diameter.
                                If nborder = 2 Then
                                    gfx.DrawRectangle(KeyedBorderPen, MainRectanglesz2)
                                Else
                                    DrawRoundedRectangle(gfx, SystemRectang.Left - 1, SystemRectang.Top - 1, _
                                                         SystemRectang.Width + 1, _
                                                         SystemRectang.Height + 1, nborder, KeyedBorderPen)
                                End If
                            End If
                    End Select
                Case "treeview", "datagridview"
                    NodeColors = GetColor(oNode, DefFore, DefBack, "bordercolor")
                    ' These grid-like controls get their outline one pixel to the right of the
                    ' widened area.
                    Dim newrectangle = New System.Drawing.Rectangle(SystemRectang.Left + 1, SystemRectang.Top, _
                                         SystemRectang.Width + 1, _
                                         SystemRectang.Height + 1)
                    KeyedBorderPen.Dispose()
                    KeyedBorderPen = New Pen(NodeColors(0), 1)
                    gfx.DrawRectangle(KeyedBorderPen, newrectangle)
                ' Boxes draw nothing here; XML_BITMAP_BOX renders the contents of a box.
                Case "box"
            End Select
        Next
        ' Clear empties the caller's own list, because the parameter holds a reference to the same
        ' List.
        Nodes.Clear()
        Nodes = Nothing
        linearGradientBC.Dispose()
        KeyedBorderPen.Dispose()
        gfx.Dispose()
        Return IMG
    End Function
    ''' <summary>
    ''' Same rendering as XML_BITMAP, for the contents of one box. Node coordinates are moved by
    ''' nLeft and nTop so the box's corner becomes (0, 0). The frame and header are drawn only when
    ''' hHeader is positive, and nested panels get their own header and caption.
    ''' </summary>
    Public Function XML_BITMAP_BOX(ByVal Nodes As List(Of Xml.XmlNode), ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal DefFore As System.Drawing.Color, ByVal DefBack As System.Drawing.Color, ByVal nTop As Integer, ByVal nLeft As Integer, ByVal hHeader As Integer) As System.Drawing.Bitmap
        Dim IMG As New Bitmap(nWidth, nHeight, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        Dim gfx As Graphics = Graphics.FromImage(IMG)
        Dim NodeColors() As System.Drawing.Color = {DefFore, DefBack}
        Dim nborderSize As Integer = 1
        Dim SystemRectang As Rectangle
        Dim KeyedBorderPen As Pen = New Pen(DefFore, 1)
        ' Stays Nothing when there is no header and no gradient label, hence the checks before
        ' each Dispose.
        Dim linearGradientBC As LinearGradientBrush
        If hHeader > 0 Then
            Dim MainRectanglesz As Rectangle = New Rectangle(0, 0, nWidth - 1, nHeight - 1)

            gfx.DrawRectangle(KeyedBorderPen, MainRectanglesz)
            gfx.DrawLine(KeyedBorderPen, New Point(1, hHeader), New Point(nWidth - 2, hHeader))
            gfx.DrawLine(KeyedBorderPen, New Point(1, hHeader + 2), New Point(nWidth - 2, hHeader + 2))
            SystemRectang = New System.Drawing.Rectangle(1, 1, nWidth - 2, hHeader - 1)
            linearGradientBC = New LinearGradientBrush(SystemRectang, DefBack, DefFore, Drawing2D.LinearGradientMode.Vertical)
            gfx.FillRectangle(linearGradientBC, SystemRectang)
        End If
        For Each oNode As Xml.XmlNode In Nodes
            ' Val turns non-numeric text into 0 and Abs turns "-3" into 3, so a bad border value
            ' does not throw here.
            Dim nborder As Integer = Math.Abs(Val(oNode.Attributes("border").Value))
            Select Case oNode.Attributes("vbtype").InnerText.ToString.ToLower
                Case "string", "double", "decimal", "integer", "date", "datetime", "keyconta"
                    NodeColors = GetColor(oNode, Color.Black, Color.White, "bordercolor")
                    ' With nLeft 5 and nTop 10, a node at left 10, top 20, width 100, height 18
                    ' gives (4, 9, 102, 20), with its border at (3, 8, 103, 21).
                    SystemRectang = New System.Drawing.Rectangle(oNode.Attributes("left").Value - nLeft - 1, _
                                                                 CType(oNode.Attributes("top").Value, Double) - nTop - 1, _
                                                                 CType(oNode.Attributes("width").Value, Double) + 2, _
                                                                 CType(oNode.Attributes("height").Value, Double) + 2)
                    Dim MainRectanglesz2 = New Rectangle(SystemRectang.Left - 1, SystemRectang.Top - 1, _
                                                 SystemRectang.Width + 1, _
                                                 SystemRectang.Height + 1)
                    KeyedBorderPen.Dispose()
                    KeyedBorderPen = New Pen(NodeColors(0), 1)
                    Dim newgray As New SolidBrush(NodeColors(1))
                    gfx.FillRectangle(newgray, SystemRectang)
                    newgray.Dispose()
                    gfx.DrawRectangle(KeyedBorderPen, MainRectanglesz2)
                Case "label"
                    ' Labels keep their own width and height. Only the position is shifted to box
                    ' coordinates, one pixel up and left.
                    SystemRectang = New System.Drawing.Rectangle(oNode.Attributes("left").Value - nLeft - 1, _
                                                                  CType(oNode.Attributes("top").Value, Double) - nTop - 1, _
                                                                  oNode.Attributes("width").Value, _
                                                                  oNode.Attributes("height").Value)
                    Select Case True
                        Case nborder = 1
                            NodeColors = GetColor(oNode, DefFore, DefBack, "bordercolor")
                            ' A label flush with the box's left or top edge gives -1. The outline
                            ' is then moved inward instead of outward: Left -1 becomes 0 and the
                            ' width shrinks by 1, which keeps the line inside the bitmap.
                            Dim lAlign As Integer = IIf(SystemRectang.Left = -1, -1, 1)
                            Dim lWidth As Integer = IIf(lAlign = -1, -1, 1)
                            Dim tAlign As Integer = IIf(SystemRectang.Top = -1, -1, 1)
                            Dim tWidth As Integer = IIf(tAlign = -1, -1, 1)
                            Dim newrectangle = New System.Drawing.Rectangle(SystemRectang.Left - lAlign, SystemRectang.Top - tAlign, _
                                                 SystemRectang.Width + lWidth, _
                                                 SystemRectang.Height + tWidth)
                            KeyedBorderPen.Dispose()
                            KeyedBorderPen = New Pen(NodeColors(0), 1)
                            gfx.DrawRectangle(KeyedBorderPen, newrectangle)
                        Case nborder >= 2
                            NodeColors = GetColor(oNode, DefFore, DefBack, "foregradi")
                            ' The brush from the header or an earlier label is disposed before it
                            ' is replaced.
                            If linearGradientBC IsNot Nothing Then linearGradientBC.Dispose()
                            linearGradientBC = New LinearGradientBrush(SystemRectang, NodeColors(0), NodeColors(1), 3, True)
                            gfx.FillRectangle(linearGradientBC, SystemRectang)
                            If oNode.Attributes("bordercolor").InnerText <> "" Then
                                NodeColors = GetColor(oNode, DefFore, DefBack, "bordercolor")
                                Dim newrectangle = New System.Drawing.Rectangle(SystemRectang.Left - 1, SystemRectang.Top - 1, _
                                                     SystemRectang.Width + 1, _
                                                     SystemRectang.Height + 1)
                                KeyedBorderPen.Dispose()
                                KeyedBorderPen = New Pen(NodeColors(0), 1)
                                If nborder = 2 Then
                                    gfx.DrawRectangle(KeyedBorderPen, newrectangle)
                                Else
                                    DrawRoundedRectangle(gfx, SystemRectang.Left - 1, SystemRectang.Top - 1, _
                                                         SystemRectang.Width + 1, _
                                                         SystemRectang.Height + 1, nborder, KeyedBorderPen)
                                End If

                            End If

                    End Select
                ' A panel is drawn as a framed sub-area. It uses the same header height as the
                ' box, with a double rule, a gradient band and a centred caption.
                Case "panel"
                    KeyedBorderPen.Dispose()
                    KeyedBorderPen = New Pen(DefFore, 1)
                    ' Panels are shifted one pixel inward and reduced by one, so at left = nLeft
                    ' the frame starts at x = 1.
                    SystemRectang = New System.Drawing.Rectangle(oNode.Attributes("left").Value - nLeft + 1, _
                                                                    CType(oNode.Attributes("top").Value, Double) - nTop + 1, _
                                                                    CType(oNode.Attributes("width").Value, Double) - 1, _
                                                                    CType(oNode.Attributes("height").Value, Double) - 1)
                    gfx.DrawRectangle(KeyedBorderPen, SystemRectang)
                    gfx.DrawLine(KeyedBorderPen, New Point(SystemRectang.Left, (SystemRectang.Top + hHeader)), New Point((SystemRectang.Left + SystemRectang.Width), (SystemRectang.Top + hHeader)))
                    gfx.DrawLine(KeyedBorderPen, New Point(SystemRectang.Left, (SystemRectang.Top + hHeader + 2)), New Point((SystemRectang.Left + SystemRectang.Width), (SystemRectang.Top + hHeader + 2)))
                    Dim MainRectanglo = New Rectangle(SystemRectang.Left + 1, SystemRectang.Top, SystemRectang.Width - 1, hHeader)
                    Dim linearG As New System.Drawing.Drawing2D.LinearGradientBrush(MainRectanglo, _
                                                                              DefBack, DefFore, Drawing2D.LinearGradientMode.Vertical)
                    gfx.FillRectangle(linearG, MainRectanglo)
                    linearG.Dispose()
                    ' Panels must have a caption attribute. The caption colour comes from
                    ' foregradi as "R,G,B", or black when it is absent or empty.
                    Dim textString As String = oNode.Attributes("caption").Value
                    Dim foregUnidadeColor As Color
                    If oNode.Attributes.GetNamedItem("foregradi") IsNot Nothing AndAlso oNode.Attributes("foregradi").InnerText <> "" Then
                        Dim colorUnid() As String = oNode.Attributes("foregradi").InnerText.Split(CChar(","))
                        ' Each of the three parts must be a whole number from 0 to 255, otherwise
                        ' Color.FromArgb throws.
                        foregUnidadeColor = Color.FromArgb(colorUnid(0), colorUnid(1), colorUnid(2))
                    Else
                        foregUnidadeColor = Color.Black
                    End If
                    Dim fntUnidadeCamp As Font
                    ' The font text is parsed by FontConverter. Without a font attribute the
                    ' caption uses Tahoma 9.
                    If oNode.Attributes.GetNamedItem("font") IsNot Nothing AndAlso oNode.Attributes("font").InnerText <> "" Then
                        Dim prdFontCon As New FontConverter
                        fntUnidadeCamp = prdFontCon.ConvertFromString(oNode.Attributes("font").InnerText)
                    Else
                        fntUnidadeCamp = New Font("Tahoma", 9)
                    End If
                    ' The caption rectangle starts nborder pixels below the panel's top, so a
                    ' larger border value lowers the caption within the header.
                    Dim RectNoFrame As New Rectangle(MainRectanglo.Left, SystemRectang.Top + nborder, SystemRectang.Width - 1, hHeader)
                    Dim strFormatK As New StringFormat
                    strFormatK.LineAlignment = StringAlignment.Center
                    strFormatK.Alignment = StringAlignment.Center
                    Dim captionBrush As New SolidBrush(foregUnidadeColor)
                    gfx.DrawString(textString, fntUnidadeCamp, captionBrush, RectNoFrame, strFormatK)
                    captionBrush.Dispose()
                    strFormatK.Dispose()
                    ' The font is disposed after drawing whether it was parsed or created here.
                    fntUnidadeCamp.Dispose()
                Case "treeview", "datagridview"
                    ' Grids are placed like labels and then outlined one pixel to the right, as in
                    ' XML_BITMAP.
                    SystemRectang = New System.Drawing.Rectangle(oNode.Attributes("left").Value - nLeft - 1, _
                                                                 CType(oNode.Attributes("top").Value, Double) - nTop - 1, _
                                                                 oNode.Attributes("width").Value, _
                                                                 oNode.Attributes("height").Value)
                    NodeColors = GetColor(oNode, DefFore, DefBack, "bordercolor")
                    Dim newrectangle = New System.Drawing.Rectangle(SystemRectang.Left + 1, SystemRectang.Top, _
                                         SystemRectang.Width + 1, _
                                         SystemRectang.Height + 1)
                    KeyedBorderPen.Dispose()
                    KeyedBorderPen = New Pen(NodeColors(0), 1)
                    gfx.DrawRectangle(KeyedBorderPen, newrectangle)
                Case "box"
            End Select
        Next
        ' As in XML_BITMAP, the caller's list comes back empty.
        Nodes.Clear()
        Nodes = Nothing
        If linearGradientBC IsNot Nothing Then linearGradientBC.Dispose()
        KeyedBorderPen.Dispose()
        gfx.Dispose()
        Return IMG
    End Function

    ''' <summary>
    ''' Returns a two-colour array. Element 0 comes from the tagColor attribute and element 1 from
    ''' backcolor, each written as "R,G,B" and falling back to DefFore or DefBack when empty.
    ''' </summary>
    Private Function GetColor(ByVal Node As Xml.XmlNode, ByVal DefFore As System.Drawing.Color, ByVal DefBack As System.Drawing.Color, Optional ByVal tagColor As String = "bordercolor") As System.Drawing.Color()
        Dim Colors() As String
        Dim foreColor As System.Drawing.Color
        ' A missing tagColor attribute is tolerated and gives DefFore. For example "255,0,0" gives
        ' pure red.
        If Node.Attributes.GetNamedItem(tagColor) IsNot Nothing AndAlso Node.Attributes(tagColor).InnerText <> "" Then
            If Node.Attributes(tagColor).InnerText <> "" Then
                Colors = Node.Attributes(tagColor).InnerText.Split(",")
                ' Parts after the third are ignored. Fewer than three parts, or a value outside 0
                ' to 255, throws.
                foreColor = Color.FromArgb(CType(Colors(0), Integer), CType(Colors(1), Integer), CType(Colors(2), Integer))
            Else
                foreColor = DefFore
            End If
        Else
            foreColor = DefFore
        End If
        Dim backColor As System.Drawing.Color
        ' backcolor is read without checking that the attribute exists, so every node passed here
        ' must carry it.
        If Node.Attributes("backcolor").InnerText <> "" Then
            Colors = Node.Attributes("backcolor").InnerText.Split(",")
            backColor = Color.FromArgb(CType(Colors(0), Integer), CType(Colors(1), Integer), CType(Colors(2), Integer))
        Else
            backColor = DefBack
        End If
        ' Callers use element 0 for pens and element 1 for fills or gradient end colours.
        Return {foreColor, backColor}
    End Function
    ''' <summary>
    ''' Outlines a rectangle with four quarter arcs of diameter m_diameter and straight sides
    ''' between them. The interior is not filled.
    ''' </summary>
    Public Sub DrawRoundedRectangle(ByVal objGraphics As Graphics, ByVal m_intxAxis As Integer, ByVal m_intyAxis As Integer, ByVal m_intWidth As Integer, ByVal m_intHeight As Integer, ByVal m_diameter As Integer, ByVal nPen As Pen)
        Dim systemRect As New RectangleF(m_intxAxis, m_intyAxis, m_intWidth, m_intHeight)
        Dim arc As New RectangleF(systemRect.Location, New SizeF(m_diameter, m_diameter))
        ' The arcs sweep 90 degrees each, starting at 180 for top-left, 270 for top-right, 0 for
        ' bottom-right and 90 for bottom-left. The arc box is moved between corners by changing
        ' only X or Y.
        objGraphics.DrawArc(nPen, arc, 180, 90)
        ' Straight sides stop half a diameter short of each corner. With x 10, width 50 and
        ' diameter 4, the top side runs from 12 to 58. CInt rounds odd halves such as 1.5 to 2.
        objGraphics.DrawLine(nPen, m_intxAxis + CInt(m_diameter / 2), m_intyAxis, m_intxAxis + m_intWidth - CInt(m_diameter / 2), m_intyAxis)
        arc.X = systemRect.Right - m_diameter
        objGraphics.DrawArc(nPen, arc, 270, 90)
        objGraphics.DrawLine(nPen, m_intxAxis + m_intWidth, m_intyAxis + CInt(m_diameter / 2), m_intxAxis + m_intWidth, m_intyAxis + m_intHeight - CInt(m_diameter / 2))
        arc.Y = systemRect.Bottom - m_diameter
        objGraphics.DrawArc(nPen, arc, 0, 90)
        objGraphics.DrawLine(nPen, m_intxAxis + CInt(m_diameter / 2), m_intyAxis + m_intHeight, m_intxAxis + m_intWidth - CInt(m_diameter / 2), m_intyAxis + m_intHeight)
        'Bottom Left 
        arc.X = systemRect.Left
        objGraphics.DrawArc(nPen, arc, 90, 90)
        objGraphics.DrawLine(nPen, m_intxAxis, m_intyAxis + CInt(m_diameter / 2), m_intxAxis, m_intyAxis + m_intHeight - CInt(m_diameter / 2))
    End Sub
    ''' <summary>
    ''' Clips any object that has Width, Height and Region to a rounded shape built as a closed
    ''' GraphicsPath. The member calls are late-bound.
    ''' </summary>
    Public Sub buttonBorderRadius(ByRef buttonObj As Object, _
                                   ByVal borderRadiusINT As Integer)
        ' The arcs use squares of borderRadiusINT, so the value is a corner diameter, not a
        ' radius.
        Dim GraphicsPathOBJ As Drawing2D.GraphicsPath = New Drawing2D.GraphicsPath
        GraphicsPathOBJ.StartFigure()
        'arc for the corner  
        GraphicsPathOBJ.AddArc( _
           New Rectangle(0, 0, borderRadiusINT, borderRadiusINT), 180, 90)
        'line to the next corner  
        'next arc width,height-r, first side after the corner    
        GraphicsPathOBJ.AddLine(40, 0, buttonObj.Width - borderRadiusINT, 0)
        GraphicsPathOBJ.AddArc(New Rectangle(buttonObj.Width - borderRadiusINT, 0, borderRadiusINT, borderRadiusINT), -90, 90)
        'line to the corner    
        'width,height-r, second side after the corner  
        GraphicsPathOBJ.AddLine(buttonObj.Width, 40, buttonObj.Width, buttonObj.Height - borderRadiusINT)
        GraphicsPathOBJ.AddArc(New Rectangle(buttonObj.Width - borderRadiusINT, buttonObj.Height - borderRadiusINT, borderRadiusINT, borderRadiusINT), 0, 90)
        GraphicsPathOBJ.AddLine(buttonObj.Width - borderRadiusINT, buttonObj.Height, borderRadiusINT, buttonObj.Height)
        GraphicsPathOBJ.AddArc(New Rectangle( _
            0, buttonObj.Height - borderRadiusINT, borderRadiusINT, borderRadiusINT), 90, 90)
        ' CloseFigure joins the last arc back to the first, and the path's gaps are filled by the
        ' connecting segments GraphicsPath adds between figures.
        GraphicsPathOBJ.CloseFigure()
        ' Setting Region clips drawing and mouse hits to the path, so the corners outside the arcs
        ' become transparent.
        buttonObj.Region = New System.Drawing.Region(GraphicsPathOBJ)
    End Sub
End Module
