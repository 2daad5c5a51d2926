/*
 * Prints the rows of a DataGridView through a print preview, laying out header, detail and footer
 * from the XML description in xePrint. InitPrint asks for a printer, applies the landscape, margin
 * and paper settings from xePrint, and hooks GradePrint to PrintPage. GradePrint is called once
 * per page: it draws the header with PrintHeader, then one detail block per grid row. When a page
 * fills, it saves the row to resume from in CurRow. After the last row it draws the footer, also
 * with PrintHeader, and resets CurRow to 0.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Xml.Linq;
using System.Drawing.Printing;

namespace OPrint
{
    public class Funcs
    {
        public int RowTotal = 0;
        /// <summary>
        /// Grid index of the first row for the next page; set when a page overflows and reset to 0
        /// after the last row.
        /// </summary>
        public int CurRow = 0;
        
        public string ExitLoop = "";
        
        public int PaginaAtual = 1;
        public string HeaderText = "";
        public string HPrint = "";
        
        /// <summary>
        /// Rows to print; its Parent also shows the wait cursor during the preview, so the grid
        /// must sit inside a control.
        /// </summary>
        public DataGridView GridPrint; 
        
        public DataGridView GridTotal; 
        
        /// <summary>
        /// Layout root: needs a Landscape attribute and Header and Body/Detail/Footer elements,
        /// with optional Margins and PaperSize attributes.
        /// </summary>
        public XElement xePrint;
        
        public void InitPrint()
        {
            PaginaAtual = 1;
            // Each call prefixes the current text, e.g. key K and text T give "K - T".
            HeaderText = ETL.Global.keyEmpresa + " - " + HeaderText;
            
            PrintDialog Printer = new PrintDialog();

            //Verificar se o cancel foi pressionado e se for cancelar evento.
            if (Printer.ShowDialog() == DialogResult.Cancel)
            {
                // Cancelling prints nothing and leaves the cursor unchanged.
                return;                
            }
            
            //Executa as ações de impressão
            Printer.PrinterSettings.PrintRange = PrintRange.AllPages;
            PrintDocument printdoc = new PrintDocument();
            printdoc.PrinterSettings = Printer.PrinterSettings;
            
            // Read without a null check, so the attribute must exist; any value other than exactly
            // "true" keeps portrait.
            if (xePrint.Attribute("Landscape").Value == "true")
			{
				printdoc.DefaultPageSettings.Landscape = true;
			}
			// Held through the modal preview and restored once the preview closes.
			GridPrint.Parent.Cursor = Cursors.WaitCursor;

            //Propriedades do impressora
			if (xePrint.Attribute("Margins") != null)
			{
				string sMargins = xePrint.Attribute("Margins").Value;
				// Four comma-separated integers, passed in the Margins constructor order left,
				// right, top, bottom, e.g. "50,50,40,40".
				string[] tokens = sMargins.Split(',');
				Margins Fields = new Margins(Convert.ToInt32(tokens[0]),Convert.ToInt32(tokens[1]),Convert.ToInt32(tokens[2]),Convert.ToInt32(tokens[3]));
				printdoc.DefaultPageSettings.Margins = Fields;
				
			}
			if (xePrint.Attribute("PaperSize") != null)
			{
				string sPaperSize = xePrint.Attribute("PaperSize").Value;
				
				string[] tokens = sPaperSize.Split(',');

				// A single token must match an installed paper name exactly; if none matches, the
				// printer's default size stays.
				if (tokens.Length == 1)
				{
					PaperSize ps;

					for (int i = 0; i <= printdoc.PrinterSettings.PaperSizes.Count - 1; i++)
					{
						ps = printdoc.PrinterSettings.PaperSizes[i];
						if (ps.PaperName == xePrint.Attribute("PaperSize").Value)
						{
							printdoc.DefaultPageSettings.PaperSize = ps;
							break;
						}
					}
				}
				else
				{
					// Three tokens make a custom size of name, width and height in hundredths of
					// an inch, e.g. "Label,400,600".
					printdoc.DefaultPageSettings.PaperSize = new PaperSize(tokens[0],Convert.ToInt32(tokens[1]),Convert.ToInt32(tokens[2]));
				}
			}
            
            printdoc.PrinterSettings.PrintRange = PrintRange.AllPages;
            // The preview renders pages by calling GradePrint until it sets HasMorePages to false.
            printdoc.PrintPage += new PrintPageEventHandler(GradePrint);        
            
            PrintPreviewDialog PrintPreview = new PrintPreviewDialog();

            PrintPreview.WindowState = FormWindowState.Maximized;
            PrintPreview.Document = printdoc;
            PrintPreview.PrintPreviewControl.Zoom = 1.0;
            
            PrintPreview.ShowDialog();
            
            GridPrint.Parent.Cursor= Cursors.Default;
        }
        
        /// <summary>
        /// Renders one page, starting at CurRow and stopping when the next position passes the
        /// bottom margin. Positions are counted in lines: an item's y is the top margin plus (its
        /// line + header lines) times the font height, minus 5.
        /// </summary>
        private void GradePrint(Object sender, PrintPageEventArgs Relatorio)
        {
        	// An empty grid, or a start past the last row, ends the document with a blank page.
        	if (CurRow > GridPrint.Rows.Count - 1)
            {
                Relatorio.HasMorePages = false;
                return;
            }
            
            Font printFont = new Font("Verdana", 9);
            float MaiorAltura = 0.0F;
            StringFormat drawFormat = new StringFormat(StringFormatFlags.LineLimit);
            
            XElement xeheader = xePrint.Element("Header");
            // CalcAltura gives the y of the last child in each section, using the same line
            // formula.
            float MaiorAlturaHeader = CalcAltura(Relatorio, xeheader);

            XElement xefooter = xePrint.Element("Body").Element("Footer");
            float MaiorAlturaFooter = CalcAltura(Relatorio, xefooter);

            // The value returned is the Top of the last header item, and it becomes the line
            // offset of every detail row on this page.
            float ytop = PrintHeader(Relatorio, xeheader, 0);
            float oldtop = 0;
            // Lines added so far on this page by the rows already drawn; it grows by Skip after
            // each row.
            float skip = 0;
            
            FontConverter converter = new FontConverter();

            int i = 0;

            float MarginTop = Relatorio.MarginBounds.Top - 0; // 0 = Extra do Top;

            // Detail must carry Font, ForeColor, BackColor and Skip attributes; its children may
            // override Font and ForeColor.
            Font printFontDet = (Font) converter.ConvertFromString(xePrint.Element("Body").Element("Detail").Attribute("Font").Value);
            Color printColorDet = ColorTranslator.FromHtml(xePrint.Element("Body").Element("Detail").Attribute("ForeColor").Value);
            Color printColorDetBak = ColorTranslator.FromHtml(xePrint.Element("Body").Element("Detail").Attribute("BackColor").Value);
            
            // Lines each row moves down, e.g. Skip 1.5 puts the third row on the page 3 lines
            // below the first.
            float skiprows = Convert.ToSingle(xePrint.Element("Body").Element("Detail").Attribute("Skip").Value);

            for (i = CurRow; i < GridPrint.Rows.Count; i++)
            {
                DataGridViewRow dr = GridPrint.Rows[i];
                foreach (XElement item in xePrint.Element("Body").Element("Detail").Elements())
                {
                	Font printFontDef = printFontDet;
                	if (item.Attribute("Font") != null)
		            {
                		printFontDef = (Font) converter.ConvertFromString(item.Attribute("Font").Value);
            		}

                    SizeF tamanhoE = new SizeF(Relatorio.Graphics.MeasureString("H", printFontDef));
                    // With the next line this always yields the item's Top plus the accumulated
                    // skip, e.g. Top 2 on the third row with Skip 1.5 gives 5.
                    if (oldtop != Convert.ToSingle(item.Attribute("Top").Value))
                    {
                        oldtop = Convert.ToSingle(item.Attribute("Top").Value);
                    }
                    oldtop = oldtop + skip;
                    
                    MaiorAltura = (float) (MarginTop + ((oldtop + ytop) * printFontDef.GetHeight(Relatorio.Graphics)) - 5);

					Color printColor = printColorDet;
                    if (item.Attribute("ForeColor") != null)
                    {
                        printColor = ColorTranslator.FromHtml(item.Attribute("ForeColor").Value);
                    }
                    
                    // Left 0 starts at the left margin and a positive value is an offset from it.
                    // A negative value is counted back from the right margin, e.g. margins 100 to
                    // 750 and Left -200 give x 550.
                    int yleft = Convert.ToInt32(item.Attribute("Left").Value);
                    if (yleft == 0) // ix = 0 indica que o texto começa onde o relatorio começa
                    {
                        yleft = Relatorio.MarginBounds.Left;
                    }
                    else if (yleft > 0) //caso contrario, ele inicia o texto com 'ix = left
                    {
                        yleft = yleft + Relatorio.MarginBounds.Left;
                        //caso negativo, ele colocará o início até a direita
                    }
                    else
                    {
                        yleft = Relatorio.MarginBounds.Right + yleft;
                    }

                    int ywidth = Convert.ToInt32(item.Attribute("Width").Value);
                    // Zero or negative width stretches to the right margin less its size, e.g. x
                    // 550 and Width 0 give 200.
                    if (ywidth <= 0)
                    {
                        ywidth = Relatorio.MarginBounds.Right + ywidth - yleft;
                    }

                    int yheight = Convert.ToInt32(item.Attribute("Height").Value); 

                    // Images are scaled into the item's rectangle, and nothing else is drawn for
                    // that item.
                    if (item.Attribute("Image") != null)
                    {
                        Size image_size = new Size();
                        Image dynamic_img = OForm.Funcs.LoadImage(item.Attribute("Image").Value, ref image_size, "\\Recursos\\");
                        RectangleF img_size = new RectangleF(yleft, MaiorAltura, ywidth, yheight);
                        Relatorio.Graphics.DrawImage(dynamic_img, img_size);
                        continue;
                    }

                    // A Height above 5 marks a text cell; 5 or less draws a horizontal rule whose
                    // pen width is the height.
                    if (Convert.ToInt32(item.Attribute("Height").Value) > 5)
                    {
                        RectangleF drawRect = new RectangleF(yleft, MaiorAltura, ywidth, yheight);
                        drawFormat = new StringFormat();
                        if (item.Attribute("TextAlign") != null)
                        {
                            switch (item.Attribute("TextAlign").Value)
                            {
                                case "64": //Right
                                    drawFormat.Alignment = StringAlignment.Far; break;
                                case "32": //Center
                                    drawFormat.Alignment = StringAlignment.Center; break;
                                default: //Left
                                    drawFormat.Alignment = StringAlignment.Near; break;
                            }
                        }
                        else
                        {
                            drawFormat.Alignment = StringAlignment.Near;
                            // An item without TextAlign is skipped entirely, so it gets neither
                            // background nor text.
                            continue;
                        }

                        SolidBrush drawBrush = new SolidBrush(printColor);

                        if (item.Attribute("BackColor") != null)
                        {
                            Color printBackColor = ColorTranslator.FromHtml(item.Attribute("BackColor").Value);
                            // Even grid indexes use the item's BackColor and odd ones use the
                            // Detail BackColor. Because i is the grid index, the bands carry on
                            // across pages.
                            if (i % 2 != 0)
                            {
                            	printBackColor = printColorDetBak;
                            }
                            
                            SolidBrush backgroundBrush = new SolidBrush(printBackColor);
                            Relatorio.Graphics.FillRectangle(backgroundBrush, drawRect);
                        }
                        
                        if (item.Attribute("Name") != null)
                        {
                            // Centers the text vertically by moving it down by half the gap
                            // between the cell height and the height of "H", plus 1.
                            drawRect.Y += Convert.ToInt32((drawRect.Height - tamanhoE.Height) / 2) + 1;
                        	string colunaNomeY = item.Attribute("Name").Value;
                            // Name must be a column name of GridPrint; the cell's formatted value
                            // is drawn, not its raw value.
                            Relatorio.Graphics.DrawString((dr.Cells[colunaNomeY]).FormattedValue.ToString(), printFontDef, drawBrush, drawRect, drawFormat);
                        }
                    }
                    else
                    {
                        // DrawLine takes end coordinates, so the computed width is used as the end
                        // x of the rule.
                        Relatorio.Graphics.DrawLine(new Pen(printColor, yheight), yleft, MaiorAltura, ywidth, MaiorAltura);
                    }
                }

                skip = skip + skiprows;
                
                // Uses the Detail font height and the Top of the row's last item to decide whether
                // the next row fits.
                float AlturaTotal = (float) (MarginTop + ((oldtop + ytop) * printFontDet.GetHeight(Relatorio.Graphics)) - 5);

                //Se ultrapassar o limite da página, ele salva o break e o GridPrint total para a próxima página.
                if (AlturaTotal > Relatorio.MarginBounds.Bottom)
                {
                    // This row has already been drawn on this page; the next page starts again
                    // with this same row.
                    CurRow = i;
                    break;
                }

            }

            //Checa se o i = GridPrint.Rows.Count - 1, o que indica qeu o gridPrint terminou. Caso sim, ele mandará um false no HasMorePages    
            if (i > GridPrint.Rows.Count - 1)
            {
                float AlturaTotal = (float)(MarginTop + ((oldtop + ytop) * printFontDet.GetHeight(Relatorio.Graphics)) - 5);
                if (AlturaTotal <= Relatorio.MarginBounds.Bottom)
                {
                    // Reuses PrintHeader for the footer, placed Skip lines below the last row; a
                    // nonzero CurTop stops the company suffix being added.
                    PrintHeader(Relatorio, xePrint.Element("Body").Element("Footer"), ytop + oldtop + skiprows);
                }
                
                Relatorio.HasMorePages = false;
                AlturaTotal = 0;
                // Starting from row 0 again lets the document be rendered a second time, e.g. when
                // printing from the preview.
                CurRow = 0;
                return;
            }
            else
            {
                Relatorio.HasMorePages = true;
            }
        }
        
        /// <summary>
        /// Draws each child of a section at lines counted from CurTop, so the same routine draws
        /// the header at 0 and the footer further down. The section needs Font and ForeColor
        /// attributes, and each child needs Top, Left, Height and Width. It returns the Top of the
        /// last child, or 1 when there are none.
        /// </summary>
        private float PrintHeader(System.Drawing.Printing.PrintPageEventArgs Relatorio, XElement xeheader, float CurTop)
		{
        	FontConverter converter = new FontConverter();
            
           	Font printFont = (Font) converter.ConvertFromString(xeheader.Attribute("Font").Value);
            Color printColor = ColorTranslator.FromHtml(xeheader.Attribute("ForeColor").Value);

            StringFormat drawFormat = new StringFormat(StringFormatFlags.LineLimit);

            float MaiorAltura = 0.0F;

            float MarginTop = Relatorio.MarginBounds.Top - 0; // 0 = Extra do Top;
            
            float ytop = 1.0F;
            
            int drawHeaderText = 0;
            
            foreach (XElement item in xeheader.Elements())
            {
            	Font printFontHeader = printFont;
            	if (item.Attribute("Font") != null)
	            {
                	printFontHeader = (Font) converter.ConvertFromString(item.Attribute("Font").Value);
            	}

                SizeF tamanhoE = new SizeF(Relatorio.Graphics.MeasureString("H", printFontHeader));
                if (ytop != Convert.ToSingle(item.Attribute("Top").Value))
                {
                    ytop = Convert.ToSingle(item.Attribute("Top").Value);
                }
                MaiorAltura = (float) (MarginTop + ((ytop + CurTop) * printFontHeader.GetHeight(Relatorio.Graphics)) - 5);
                
				Color printColor2 = printColor;
                if (item.Attribute("ForeColor") != null)
                {
                    printColor2 = ColorTranslator.FromHtml(item.Attribute("ForeColor").Value);
                }
                
                int yleft = Convert.ToInt32(item.Attribute("Left").Value);
                // Keeps the raw Left, because the width rule below depends on whether it was 0.
                int xleft = Convert.ToInt32(item.Attribute("Left").Value);
                if (yleft == 0) // ix = 0 indica que o texto começa onde o relatorio começa
                {
                    yleft = Relatorio.MarginBounds.Left;
                }
                else if (yleft > 0) //caso contrario, ele inicia o texto com 'ix = left
                {
                    yleft = yleft + Relatorio.MarginBounds.Left;
                    //caso negativo, ele colocará o início até a direita
                }
                else
                {
                    yleft = Relatorio.MarginBounds.Right + yleft;
                }

                int yheight = Convert.ToInt32(item.Attribute("Height").Value); 
                int ywidth = Convert.ToInt32(item.Attribute("Width").Value);

                if (ywidth <= 0)
                {
                	// With Left 0, the width is measured from the page edge: right margin 750 and
                	// Width -50 give 700, while Left 20 (x 120) gives 750 − 50 − 120 = 580.
                	if (xleft == 0)
					{
						ywidth = Relatorio.MarginBounds.Right + ywidth;
					}
					else
					{
                    	ywidth = Relatorio.MarginBounds.Right + ywidth - yleft;
					}
                }

                if (item.Attribute("Image") != null)
                {
                    Size image_size = new Size();
                    Image dynamic_img = OForm.Funcs.LoadImage(item.Attribute("Image").Value, ref image_size, "\\Recursos\\");

                    RectangleF img_size = new RectangleF(yleft, MaiorAltura, ywidth, yheight);

                    Relatorio.Graphics.DrawImage(dynamic_img, img_size);
                    continue;
                }
                
                //Imprime o texto    
                if (Convert.ToInt32(item.Attribute("Height").Value) > 5)
                {
                    RectangleF drawRect = new RectangleF(yleft, MaiorAltura, ywidth, yheight);
                    drawFormat = new StringFormat();
                    if (item.Attribute("TextAlign") != null)
                    {
                        switch (item.Attribute("TextAlign").Value)
                        {
                            case "64": //Right
                                drawFormat.Alignment = StringAlignment.Far; break;
                            case "32": //Center
                                drawFormat.Alignment = StringAlignment.Center; break;
                            default: //Left
                                drawFormat.Alignment = StringAlignment.Near; break;
                        }
                    }
                    else
                    {
                        drawFormat.Alignment = StringAlignment.Near;
                        // Without TextAlign the item is skipped and draws no text.
                        continue;
                    }

                    SolidBrush drawBrush = new SolidBrush(printColor2);

                    // The first text item is drawn plainly, with " - " and the company key
                    // appended when CurTop is 0. Later items fill their BackColor, if set, and
                    // only then are centered vertically.
                    if (drawHeaderText > 0)
                    {
                    	if (item.Attribute("BackColor") != null)
                    	{
                            Color printBackColor = ColorTranslator.FromHtml(item.Attribute("BackColor").Value);
                            SolidBrush backgroundBrush = new SolidBrush(printBackColor);
                            Relatorio.Graphics.FillRectangle(backgroundBrush, drawRect);
                            drawRect.Y += Convert.ToInt32((drawRect.Height - tamanhoE.Height) / 2) + 1;
                        }
                        Relatorio.Graphics.DrawString(item.Attribute("Text").Value, printFontHeader, drawBrush, drawRect, drawFormat);
                    }
                    else if (CurTop == 0)
                    {
                    	Relatorio.Graphics.DrawString(item.Attribute("Text").Value + " - " + ETL.Global.keyEmpresa, printFontHeader, drawBrush, drawRect, drawFormat);
                       	drawHeaderText = 1;
                    }
                    else
                    {
                        Relatorio.Graphics.DrawString(item.Attribute("Text").Value, printFontHeader, drawBrush, drawRect, drawFormat);
                        drawHeaderText = 1;
                    }
                    
                }
                else
                {
                    // DrawLine takes end coordinates, so the width value is the end x of the rule.
                    Relatorio.Graphics.DrawLine(new Pen(printColor2, yheight), yleft, MaiorAltura, ywidth, MaiorAltura);
                }
            }            
            return ytop;
        }

        /// <summary>
        /// Returns the y of the section's last child using the line formula, or 0 when there are no
        /// children; the section needs a Font attribute and each child a Top.
        /// </summary>
        private float CalcAltura(System.Drawing.Printing.PrintPageEventArgs Relatorio, XElement xe)
        {
            FontConverter converter = new FontConverter();
            Font printFont = (Font) converter.ConvertFromString(xe.Attribute("Font").Value);

            StringFormat drawFormat = new StringFormat(StringFormatFlags.LineLimit);

            float MaiorAltura = 0.0F;
            float MarginTop = Relatorio.MarginBounds.Top - 0; // 0 = Extra do Top;
            float ytop = 1;

            foreach (XElement item in xe.Elements())
            {
            	Font printFontHeader = printFont;
            	if (item.Attribute("Font") != null)
	            {
                	printFontHeader = (Font) converter.ConvertFromString(item.Attribute("Font").Value);
            	}

            	ytop = Convert.ToSingle(item.Attribute("Top").Value);
                MaiorAltura = (float) (MarginTop + ((ytop) * printFontHeader.GetHeight(Relatorio.Graphics)) - 5);
            }
            return MaiorAltura;
        }
    }
}
