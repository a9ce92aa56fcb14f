/*
 * Builds the SpreadsheetML style sheet for the exporter's workbook: the fonts, fills, borders and
 * cell formats that a cell selects through its style index. Two of the fills take their color from
 * the headerColor and rowColor fields, each matched by exact name against a fixed list of named
 * colors, so those fields must hold their values before CreateStylesheet runs. Every collection is
 * filled in append order, and that order alone gives each font, fill, border and format the index
 * the cell formats point at. The sections are then added to the stylesheet root in the sequence
 * the schema requires, and the finished tree is returned.
 */
namespace Pelvera.SPInsight.Core.Exporting
{
    using System;
    using System.Linq;
    using DocumentFormat.OpenXml;
    using DocumentFormat.OpenXml.Packaging;
    using DocumentFormat.OpenXml.Spreadsheet;

    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// Creates a new Stylesheet tree on every call and reads headerColor and rowColor only at
        /// that moment, so changing either field afterwards has no effect on a stylesheet already
        /// built. The result belongs to no package part yet. The cell format list near the end is
        /// the public face of this method: a cell whose StyleIndex is 1 gets the bold font, the
        /// header fill and thin borders, and index 2 gets the row fill.
        /// </summary>
        public Stylesheet CreateStylesheet()
        {
            // Declares x14ac as an ignorable markup-compatibility prefix, so a consumer that does
            // not understand that namespace may skip its attributes instead of failing to open the
            // styles part.
            Stylesheet ss = new Stylesheet() { MCAttributes = new MarkupCompatibilityAttributes() { Ignorable = "x14ac" } };
            // The mc prefix has to be declared on the root, because the Ignorable attribute set
            // just above is written in that namespace.
            ss.AddNamespaceDeclaration("mc", "http://schemas.openxmlformats.org/markup-compatibility/2006");
            // Binds the x14ac prefix that the Ignorable list names; a prefix named there but never
            // declared would leave the markup-compatibility attribute pointing at nothing.
            ss.AddNamespaceDeclaration("x14ac", "http://schemas.microsoft.com/office/spreadsheetml/2009/9/ac");
            // Holds every font this method defines; a font's position in this collection is the
            // FontId the cell formats use.
            Fonts fts = new Fonts() { Count = 1U, KnownFonts = true };

            // Font 0, the base font: the style-format master and every cell format with FontId 0
            // draw on it.
            Font ft = new Font();
            // Only font 0 and fonts 4 to 6 carry an explicit size element; the other fonts in this
            // method have no size of their own.
            FontSize fontSize = new FontSize() { Val = 11D };
            // Refers to entry 1 of the workbook theme's color list instead of a literal color
            // value, so the shade comes from whatever theme the workbook uses.
            Color color2 = new Color() { Theme = 1U };
            FontName fontName2 = new FontName() { Val = "Calibri" };
            FontFamilyNumbering fontFamilyNumbering2 = new FontFamilyNumbering() { Val = 2 };
            // Ties the font to the theme's minor font scheme; of all the fonts here, only font 0
            // sets a scheme.
            FontScheme fontScheme1 = new FontScheme() { Val = FontSchemeValues.Minor };

            // Children are appended in the same order as the base font is written element by
            // element: size, color, name, family, scheme.
            ft.Append(fontSize);
            ft.Append(color2);
            ft.Append(fontName2);
            ft.Append(fontFamilyNumbering2);
            ft.Append(fontScheme1);

            // font1
            Font ft1 = new Font(new Bold(),
                        new Color() { Theme = 1U },
                        new FontName() { Val = "Calibri" },
                        new FontFamilyNumbering() { Val = 2 });

            // font2
            Font ft2 = new Font(
                        new Bold(),
                        new Underline(),
                        new Color() { Rgb = "00008B" },
                        new FontName() { Val = "Calibri" },
                        new FontFamilyNumbering() { Val = 2 });

            // font3
            Font ft3 = new Font(
                        new Bold(),
                        new Color() { Rgb = "00FF4500" },
                        new FontName() { Val = "Calibri" },
                        new FontFamilyNumbering() { Val = 2 });

            // font4
            Font ft4 = new Font(
                        new Bold(),
                        new FontName() { Val = "Calibri" },
                        new FontFamilyNumbering() { Val = 2 },
                        new FontSize() { Val = 16D });

            // font5
            Font ft5 = new Font(
            new FontName() { Val = "Calibri" },
                        new FontFamilyNumbering() { Val = 2 },
                        new FontSize() { Val = 20D });

            // font6
            Font ft6 = new Font(
                        new FontName() { Val = "Calibri" },
                        new FontFamilyNumbering() { Val = 2 },
                        new FontSize() { Val = 15D });
            // font7
            Font ft7 = new Font(
                        new Bold(),
                        new Color() { Rgb = "808080" },
                        new FontName() { Val = "Calibri" },
                        new FontFamilyNumbering() { Val = 2 });

            // fonts8
            Font ft8 = new Font(
                        new Bold(),
                        new Color() { Rgb = "FF0000" },
                        new FontName() { Val = "Calibri" },
                        new FontFamilyNumbering() { Val = 2 });

            // Append order fixes the FontId values: this base font becomes index 0, which format
            // 0, the style master and several other formats use.
            fts.Append(ft);
            // Font 1: bold with theme color 1 and no size element; only format 1, the header
            // format, uses it.
            fts.Append(ft1);
            // Font 2: bold and underlined in color 00008B; used by formats 3, 7 and 12.
            fts.Append(ft2);
            // Font 3: bold in color 00FF4500; used by format 4 only.
            fts.Append(ft3);
            // Font 4: bold at 16 points with no color element; used by format 5.
            fts.Append(ft4);
            // Font 5: plain Calibri at 20 points, with neither bold nor color.
            fts.Append(ft5);
            // Font 6: plain Calibri at 15 points; used by format 6.
            fts.Append(ft6);
            // Font 7: bold in color 808080; used by format 9.
            fts.Append(ft7);
            // Font 8: bold in color FF0000; used by format 13, the only format that sets
            // ApplyFont.
            fts.Append(ft8);

            // A fill's FillId is its position in this collection, so the five appends at the end
            // of the fill section decide which fill formats 1, 2, 8 and 11 receive.
            Fills it = new Fills() { Count = 5U };

            // Fill 0 has no pattern. Excel expects the first two fills of a workbook to be a none
            // pattern and then a gray125 pattern, so these two must stay first.
            Fill fill2 = new Fill();
            PatternFill patternFill1 = new PatternFill() { PatternType = PatternValues.None };

            fill2.Append(patternFill1);

            //Fill1

            Fill fill3 = new Fill();
            // Fill 1, the gray125 pattern, is the second of the two fills Excel expects at the
            // front of the list.
            PatternFill patternFill2 = new PatternFill() { PatternType = PatternValues.Gray125 };
            fill3.Append(patternFill2);
            // Fill 2, the header fill. Its pattern is chosen from headerColor below and then
            // appended into this element.
            Fill fill31 = new Fill();


            // Declared without a value; every branch of the chain below assigns it, which is what
            // lets the compiler accept its use afterwards.
            PatternFill patternFill21;
            // A null headerColor skips the name lookup and takes the final else branch, which
            // gives the 00B0E0E6 fill, the same value the PowderBlue branch uses.
            if (headerColor != null)
            {
                // String == is an ordinal, case-sensitive comparison, so "whitesmoke" or "
                // WhiteSmoke" matches no branch and ends up in the white fallback at the bottom of
                // the chain. Each branch builds a solid pattern: its foreground is the named color
                // as eight hex digits with a leading 00, over an indexed background of 64. The
                // row-color chain further down lists the same names with the same values, so a
                // color added to one chain should be added to the other as well.
                if (headerColor == "WhiteSmoke")
                {
                    // Example: headerColor "WhiteSmoke" leads to foreground 00F5F5F5. That becomes
                    // fill 2, so every cell styled with format 1 shows this color behind its bold
                    // header text.
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00F5F5F5" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "Snow")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00FFFAFA" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "MistyRose")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00FFE4E1" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "Seashell")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00FFF5EE" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "Linen")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00FAF0E6" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "AntiqueWhite")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00FAEBD7" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "BlanchedAlmond")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00FFEBCD" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "PapayaWhip")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00FFEFD5" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "OldLace")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00FDF5E6" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "FloralWhite")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00FFFAF0" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "Cornsilk")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00FFF8DC" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "LemonChiffon")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00FFFACD" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "Beige")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00F5F5DC" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "LightGoldenrodYellow")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00FAFAD2" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "LightYellow")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00FFFFE0" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "Ivory")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00FFFFF0" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "MintCream")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00F5FFFA" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "Azure")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00F0FFFF" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "LightCyan")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00E0FFFF" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "AliceBlue")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00F0F8FF" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "Lavender")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00E6E6FA" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "GhostWhite")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00F8F8FF" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "LavenderBlush")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00FFF0F5" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "Gainsboro")
                {
                    // Example: headerColor "Gainsboro" leads to foreground 00DCDCDC for fill 2.
                    // The build is the same as in every other branch.
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00DCDCDC" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid };
                }
                else if (headerColor == "LightGrey")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00D3D3D3" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "PeachPuff")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00FFDAB9" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "Bisque")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00FFE4C4" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "NavajoWhite")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00FFDEAD" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "Moccasin")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00FFE4B5" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "Wheat")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00F5DEB3" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "Pink")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00FFC0CB" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "LightPink")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00FFB6C1" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "Silver")
                {
                    // Example: headerColor "Silver" leads to foreground 00C0C0C0 for the header
                    // fill.
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00C0C0C0" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "LightGreen")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "0090EE90" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "PaleGreen")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "0098FB98" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "Aquamarine")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "007FFFD4" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "PowderBlue")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00B0E0E6" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "LightBlue")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00ADD8E6" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "SkyBlue")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "0087CEEB" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "LightSkyBlue")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "0087CEFA" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "LightSteelBlue")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00B0C4DE" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "HotPink")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00FF69B4" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "RosyBrown")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00BC8F8F" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "Tomato")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00FF6347" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "SandyBrown")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00F4A460" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "CornflowerBlue")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "006495ED" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "Red")
                {
                    // Example: headerColor "Red" leads to foreground 00FF0000, the same hex digits
                    // as the bold font 8 apart from the leading 00.
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00FF0000" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "OrangeRed")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00FF4500" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "Orange")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00FFA500" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "GreenYellow")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00ADFF2F" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "Blue")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "000000FF" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "Chocolate")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00D2691E" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "LightSeaGreen")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "0020B2AA" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "Olive")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00808000" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "Green")
                {
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00008000" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else if (headerColor == "Black")
                {
                    // Example: headerColor "Black" leads to foreground 00000000, a solid fill like
                    // every other branch.
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00000000" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
                else
                {
                    // Any non-null name not listed above, including differently cased or padded
                    // spellings of listed names, gets foreground 00FFFFFF. An unknown name
                    // therefore produces a white header fill without raising an error.
                    patternFill21 = new PatternFill(
                        new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00FFFFFF" } },
                        new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
                }
            }
            else
            {
                // Used when headerColor is null: a solid 00B0E0E6 foreground, which matches the
                // PowderBlue branch, so null and "PowderBlue" give the same header.
                patternFill21 = new PatternFill(
                       new ForegroundColor() { Rgb = new HexBinaryValue() { Value = "00B0E0E6" } },
                       new BackgroundColor() { Indexed = 64U }) { PatternType = PatternValues.Solid }; ;
            }
            // The chosen pattern becomes the only child of fill 2, whichever branch built it.
            fill31.Append(patternFill21);

            // Fill 3, the row fill. It is used by formats 2, 8 and 11, and its foreground comes
            // from rowColor.
            Fill fill32 = new Fill();

            // Unlike the header fill, this pattern is created once with no children. Only the
            // foreground element changes between branches, and both color elements are appended
            // after the chain.
            PatternFill patternFill22 = new PatternFill() { PatternType = PatternValues.Solid };
            // A starting value for the foreground; both the non-null and the null path below
            // assign a new element to this variable before it is appended.
            ForegroundColor foregroundColor11 = new ForegroundColor() { Rgb = "0000FFFF" };

            // A null rowColor goes to the final else branch, which gives foreground 00B0E0E6, the
            // same as the PowderBlue branch and the same as the null header case.
            if (rowColor != null)
            {
                // An ordinal, case-sensitive comparison like the header chain. Each branch creates
                // a fresh ForegroundColor and replaces the local, so only the element from the
                // matching branch is ever attached to the pattern.
                if (rowColor == "WhiteSmoke")
                {
                    // Example: rowColor "WhiteSmoke" gives foreground 00F5F5F5; fill 3 then pairs
                    // it with the fixed 00FFA500 background set after the chain.
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00F5F5F5" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "Snow")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00FFFAFA" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "MistyRose")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00FFE4E1" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "Seashell")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00FFF5EE" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "Linen")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00FAF0E6" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "AntiqueWhite")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00FAEBD7" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "BlanchedAlmond")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00FFEBCD" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "PapayaWhip")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00FFEFD5" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "OldLace")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00FDF5E6" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "FloralWhite")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00FFFAF0" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "Cornsilk")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00FFF8DC" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "LemonChiffon")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00FFFACD" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "Beige")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00F5F5DC" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "LightGoldenrodYellow")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00FAFAD2" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "LightYellow")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00FFFFE0" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "Ivory")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00FFFFF0" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "MintCream")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00F5FFFA" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "Azure")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00F0FFFF" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "LightCyan")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00E0FFFF" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "AliceBlue")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00F0F8FF" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "Lavender")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00E6E6FA" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "GhostWhite")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00F8F8FF" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "LavenderBlush")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00FFF0F5" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "Gainsboro")
                {
                    // Example: rowColor "Gainsboro" gives foreground 00DCDCDC, the same value the
                    // header chain uses for that name.
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00DCDCDC" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "LightGrey")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00D3D3D3" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "PeachPuff")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00FFDAB9" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "Bisque")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00FFE4C4" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "NavajoWhite")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00FFDEAD" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "Moccasin")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00FFE4B5" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "Wheat")
                {
                    // Example: rowColor "Wheat" gives foreground 00F5DEB3. Formats 2, 8 and 11 all
                    // show it, since they share fill 3.
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00F5DEB3" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "Pink")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00FFC0CB" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "LightPink")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00FFB6C1" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "Silver")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00C0C0C0" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "LightGreen")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "0090EE90" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "PaleGreen")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "0098FB98" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "Aquamarine")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "007FFFD4" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "PowderBlue")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00B0E0E6" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "LightBlue")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00ADD8E6" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "SkyBlue")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "0087CEEB" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "LightSkyBlue")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "0087CEFA" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "LightSteelBlue")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00B0C4DE" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "HotPink")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00FF69B4" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "RosyBrown")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00BC8F8F" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "Tomato")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00FF6347" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "SandyBrown")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00F4A460" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "CornflowerBlue")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "006495ED" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "Red")
                {
                    // Example: rowColor "Red" gives foreground 00FF0000 for the row fill.
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00FF0000" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "OrangeRed")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00FF4500" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "Orange")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00FFA500" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "GreenYellow")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00ADFF2F" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "Blue")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "000000FF" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "Chocolate")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00D2691E" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "LightSeaGreen")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "0020B2AA" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "Olive")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00808000" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "Green")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00008000" };
                    foregroundColor11 = foregroundColor111;
                }
                else if (rowColor == "Black")
                {
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00000000" };
                    foregroundColor11 = foregroundColor111;
                }
                else
                {
                    // Any non-null name not listed, including names that differ only in case,
                    // gives foreground 00FFFFFF, matching the header chain's fallback.
                    ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00FFFFFF" };
                    foregroundColor11 = foregroundColor111;
                }
            }
            else
            {
                // Used when rowColor is null: 00B0E0E6, the same as both the PowderBlue branch and
                // the header fill's null case.
                ForegroundColor foregroundColor111 = new ForegroundColor() { Rgb = "00B0E0E6" };
                foregroundColor11 = foregroundColor111;
            }

            // The row fill's background is fixed at 00FFA500 whatever rowColor holds; unlike the
            // header fill, it uses a literal RGB background rather than indexed color 64.
            BackgroundColor backgroundColor11 = new BackgroundColor() { Rgb = "00FFA500" };
            // The foreground is appended before the background because a patternFill lists fgColor
            // ahead of bgColor in the SpreadsheetML schema.
            patternFill22.Append(foregroundColor11);
            patternFill22.Append(backgroundColor11);

            // The pattern becomes the only child of fill 3.
            fill32.Append(patternFill22);

            // Fill 4: a solid fill with a fixed FFFFFF00 foreground that depends on neither color
            // field.
            Fill fill4 = new Fill();

            PatternFill patternFill3 = new PatternFill() { PatternType = PatternValues.Solid };
            // Unlike the named-color values, this one starts with FF rather than 00 in its first
            // two hex digits.
            ForegroundColor foregroundColor2 = new ForegroundColor() { Rgb = "FFFFFF00" };
            // The background uses indexed color 64, like the header fill.
            BackgroundColor backgroundColor2 = new BackgroundColor() { Indexed = 64U };

            // The same foreground-then-background order as the other solid fills.
            patternFill3.Append(foregroundColor2);
            patternFill3.Append(backgroundColor2);

            // Wraps the pattern as fill 4.
            fill4.Append(patternFill3);

            // These five appends define FillId 0 to 4 in this order: none, gray125, header, row,
            // fixed solid. Swapping any of them would recolor every format that names a fill.
            it.Append(fill2);
            // Fill 1 must directly follow fill 0 to keep the two fills Excel reserves at the
            // front.
            it.Append(fill3);
            // Fill 2 is the header fill; format 1 points at it.
            it.Append(fill31);
            // Fill 3 is the row fill; formats 2, 8 and 11 point at it.
            it.Append(fill32);
            // Fill 4 is the fixed solid fill.
            it.Append(fill4);

            // A border's BorderId is its position in this collection. The variable names do not
            // follow that order: border2 is appended first and becomes index 0.
            Borders bd = new Borders() { Count = 1U };

            // Thin lines on all four sides with no diagonal element; this becomes BorderId 1 and
            // is used by the header format.
            Border border1 = new Border();
            // The side elements are created in left, right, top, bottom order, the same order in
            // which they are appended.
            LeftBorder leftBorder1 = new LeftBorder() { Style = BorderStyleValues.Thin };
            RightBorder rightBorder1 = new RightBorder() { Style = BorderStyleValues.Thin };
            TopBorder topBorder1 = new TopBorder() { Style = BorderStyleValues.Thin };
            BottomBorder bottomBorder1 = new BottomBorder() { Style = BorderStyleValues.Thin };

            // Within a border the schema expects left, right, top, bottom and then diagonal, so
            // these appends follow that sequence.
            border1.Append(leftBorder1);
            border1.Append(rightBorder1);
            border1.Append(topBorder1);
            border1.Append(bottomBorder1);

            // Thin lines on all four sides plus an empty diagonal; this becomes BorderId 0, the
            // border that format 0, the style master and every format with BorderId 0 refer to.
            Border border2 = new Border();
            LeftBorder leftBorder2 = new LeftBorder() { Style = BorderStyleValues.Thin };
            RightBorder rightBorder2 = new RightBorder() { Style = BorderStyleValues.Thin };
            TopBorder topBorder2 = new TopBorder() { Style = BorderStyleValues.Thin };
            BottomBorder bottomBorder2 = new BottomBorder() { Style = BorderStyleValues.Thin };
            // A diagonal element with no style, which draws no diagonal line; this is the only
            // structural difference from border1.
            DiagonalBorder diagonalBorder1 = new DiagonalBorder();

            // The diagonal is appended last, after the four sides, following the schema's child
            // order.
            border2.Append(leftBorder2);
            border2.Append(rightBorder2);
            border2.Append(topBorder2);
            border2.Append(bottomBorder2);
            border2.Append(diagonalBorder1);

            // BorderId 2: a thick left line and a thin right line, with no top or bottom; used by
            // format 8.
            Border border3 = new Border(
                new LeftBorder() { Style = BorderStyleValues.Thick },
                new RightBorder() { Style = BorderStyleValues.Thin });

            // BorderId 3: only a thin right line; used by format 12.
            Border border4 = new Border(
                new RightBorder() { Style = BorderStyleValues.Thin });

            // BorderId 4: thick left, thin right and thin bottom; used by format 11.
            Border border5 = new Border(
                new LeftBorder() { Style = BorderStyleValues.Thick },
                new RightBorder() { Style = BorderStyleValues.Thin },
                new BottomBorder() { Style = BorderStyleValues.Thin });

            // BorderId 5: thin right and thin bottom; used by formats 7 and 10.
            Border border6 = new Border(
                new RightBorder() { Style = BorderStyleValues.Thin },
                new BottomBorder() { Style = BorderStyleValues.Thin });

            // Appending border2 first makes it index 0, so cells on the default border ids get the
            // four-sided thin outline together with the empty diagonal.
            bd.Append(border2);
            // Index 1, the four-sided thin border without a diagonal, which the header format
            // names.
            bd.Append(border1);
            // Indexes 2 to 5 follow in append order: border3, border4, border5, border6.
            bd.Append(border3);
            bd.Append(border4);
            bd.Append(border5);
            bd.Append(border6);

            // The single master cell style format; each cell format below sets FormatId 0 and so
            // links to this entry.
            CellStyleFormats csfs = new CellStyleFormats() { Count = 1U };
            // The master uses font 0, fill 0 and border 0, so it carries the four-sided thin
            // border from index 0.
            CellFormat cft = new CellFormat() { NumberFormatId = 0U, FontId = 0U, FillId = 0U, BorderId = 0U };

            // The master becomes index 0, the only valid FormatId value.
            csfs.Append(cft);

            // A cell's StyleIndex is the position of its format in this list. The fourteen appends
            // below set those positions from 0 to 13.
            CellFormats cfs = new CellFormats() { Count = 4U };
            // Format 0: font 0, fill 0, border 0, with no apply flags.
            CellFormat cellFormat1 = new CellFormat() { NumberFormatId = 0U, FontId = 0U, FillId = 0U, BorderId = 0U, FormatId = 0U };
            // Format 1, the header format: bold font 1, header fill 2 and four-sided thin border
            // 1. With headerColor "Gainsboro" a cell with this style shows bold text on 00DCDCDC
            // inside a thin outline.
            CellFormat cellFormat2 = new CellFormat() { NumberFormatId = 0U, FontId = 1U, FillId = 2U, BorderId = 1U, FormatId = 0U, ApplyFill = true, ApplyBorder = true };
            // Format 2: the base font over the row fill 3 with border 0. With rowColor "Wheat" the
            // cell background is 00F5DEB3.
            CellFormat cellFormat3 = new CellFormat() { NumberFormatId = 0U, FontId = 0U, FillId = 3U, BorderId = 0U, FormatId = 0U, ApplyFill = true };
            // Format 3: font 2, the bold underlined font in 00008B, on border 0. It sets ApplyFill
            // but gives no FillId.
            CellFormat cellFormat4 = new CellFormat() { NumberFormatId = 0U, FontId = 2U, BorderId = 0U, FormatId = 0U, ApplyFill = true };
            // Format 4: font 3, bold in 00FF4500, on border 0, with no FillId.
            CellFormat cellFormat5 = new CellFormat() { NumberFormatId = 0U, FontId = 3U, BorderId = 0U, FormatId = 0U, ApplyFill = true };
            // Format 5: font 4, the bold 16-point font, on border 0.
            CellFormat cellFormat6 = new CellFormat() { NumberFormatId = 0U, FontId = 4U, BorderId = 0U, FormatId = 0U, ApplyFill = true };
            // Format 6: font 6, the plain 15-point font, on border 0.
            CellFormat cellFormat7 = new CellFormat() { NumberFormatId = 0U, FontId = 6U, BorderId = 0U, FormatId = 0U, ApplyFill = true };
            // Format 7: the bold underlined font 2 with border 5, thin right and bottom lines
            // only.
            CellFormat cellFormat8 = new CellFormat() { NumberFormatId = 0U, FontId = 2U, BorderId = 5U, FormatId = 0U, ApplyFill = true };
            // Format 8: the base font over row fill 3 with border 2, a thick left and thin right
            // line.
            CellFormat cellFormat9 = new CellFormat() { NumberFormatId = 0U, FontId = 0U, FillId = 3U, BorderId = 2U, FormatId = 0U, ApplyFill = true };
            // Format 9: font 7, bold in 808080, on fill 0 and border 0.
            CellFormat cellFormat10 = new CellFormat() { NumberFormatId = 0U, FontId = 7U, FillId = 0U, BorderId = 0U, FormatId = 0U, ApplyFill = true };
            // Format 10: the base font with border 5, thin right and bottom, and no FillId.
            CellFormat cellFormat11 = new CellFormat() { NumberFormatId = 0U, FontId = 0U, BorderId = 5U, FormatId = 0U, ApplyFill = true };
            // Format 11: the base font over row fill 3 with border 4, thick left, thin right and
            // thin bottom.
            CellFormat cellFormat12 = new CellFormat() { NumberFormatId = 0U, FontId = 0U, FillId = 3U, BorderId = 4U, FormatId = 0U, ApplyFill = true };
            // Format 12: the bold underlined font 2 on fill 0 with border 3, a single thin right
            // line.
            CellFormat cellFormat13 = new CellFormat() { NumberFormatId = 0U, FontId = 2U, FillId = 0U, BorderId = 3U, FormatId = 0U, ApplyFill = true };
            // Format 13: font 8, bold in FF0000, and the only format here that sets ApplyFont
            // instead of ApplyFill.
            CellFormat cellFormat14 = new CellFormat() { NumberFormatId = 0U, FontId = 8U, FillId = 0U, BorderId = 0U, FormatId = 0U, ApplyFont = true };

            // Append order is the style index, so cellFormat1 is index 0 and cellFormat14 is index
            // 13; inserting a format anywhere but the end renumbers every later one.
            cfs.Append(cellFormat1);
            cfs.Append(cellFormat2);
            cfs.Append(cellFormat3);
            cfs.Append(cellFormat4);
            cfs.Append(cellFormat5);
            cfs.Append(cellFormat6);
            cfs.Append(cellFormat7);
            cfs.Append(cellFormat8);
            cfs.Append(cellFormat9);
            cfs.Append(cellFormat10);
            cfs.Append(cellFormat11);
            cfs.Append(cellFormat12);
            cfs.Append(cellFormat13);
            cfs.Append(cellFormat14);

            // Exactly one named cell style is defined.
            CellStyles css = new CellStyles() { Count = 1U };
            // Builtin id 0 is the built-in Normal style; FormatId 0 links it to the single master
            // format above.
            CellStyle cellStyle1 = new CellStyle() { Name = "Normal", FormatId = 0U, BuiltinId = 0U };

            css.Append(cellStyle1);

            // An empty differential-format list, so no dxf index is valid for conditional
            // formatting with this stylesheet.
            DifferentialFormats dfs = new DifferentialFormats() { Count = 0U };

            // No custom table styles are defined; the defaults name styles built into Excel for
            // new tables and pivot tables.
            TableStyles tss = new TableStyles() { Count = 0U, DefaultTableStyle = "TableStyleMedium2", DefaultPivotStyle = "PivotStyleMedium9" };

            StylesheetExtensionList ssel = new StylesheetExtensionList();

            // The extension element carries only its Uri and has no child content.
            StylesheetExtension stylesheetExtension1 = new StylesheetExtension() { Uri = "{EB79DEF2-80B8-43e5-95BD-54CBDDF9020C}" };

            ssel.Append(stylesheetExtension1);

            // The sections are appended in the order the stylesheet schema requires: fonts, fills,
            // borders, cellStyleXfs, cellXfs, cellStyles, dxfs, tableStyles and then the extension
            // list. A different order can produce a styles part that Excel refuses to load.
            ss.Append(fts);
            // Fills go directly after fonts; this section holds the two color-driven fills at
            // indexes 2 and 3.
            ss.Append(it);
            // Borders follow fills, as the schema requires.
            ss.Append(bd);
            // The master formats must come before the cell formats that refer to them by FormatId.
            ss.Append(csfs);
            // This is the list that cells' StyleIndex values refer to.
            ss.Append(cfs);
            ss.Append(css);
            ss.Append(dfs);
            ss.Append(tss);
            // The extension list goes last, after every other section.
            ss.Append(ssel);

            // Returns a fresh tree that belongs to no package part; each call builds new elements,
            // so the result is not shared with any earlier call.
            return ss;
        }
    }
}
