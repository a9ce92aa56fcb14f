/*
 * Builds the SpreadsheetML stylesheet for an Excel export: fonts, fills, borders, cell formats and
 * the Normal cell style, all as an in-memory Open XML tree. Two fills depend on the instance's
 * headerColor and rowColor fields, which are matched by exact name against a fixed set of color
 * names and turned into ARGB hex values. Everything else is fixed. Cells choose a look through
 * their style index, a position in the cell formats list. Each format points by position into the
 * font, fill and border lists, so the order of every Append call decides which look a given index
 * gets.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Pelvera.SharePoint.Remoting;
using System;
using System.Linq;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxFileExporter : IDisposable
    {
        /// <summary>
        /// Returns a new, unattached Stylesheet on every call, reading only the headerColor and
        /// rowColor fields; the caller must attach it to a workbook styles part. Calling it after
        /// those fields change gives a different header or row fill, while every index stays the
        /// same.
        /// </summary>
        public Stylesheet CreateStylesheet()
        {
            // Marks the x14ac prefix as ignorable through markup compatibility, so readers that
            // don't know that namespace skip its attributes. Both namespace declarations below
            // must be present for the mc:Ignorable value to resolve.
            Stylesheet stylesheet1 = new Stylesheet() { MCAttributes = new MarkupCompatibilityAttributes() { Ignorable = "x14ac" } };
            stylesheet1.AddNamespaceDeclaration("mc", "http://schemas.openxmlformats.org/markup-compatibility/2006");
            stylesheet1.AddNamespaceDeclaration("x14ac", "http://schemas.microsoft.com/office/spreadsheetml/2009/9/ac");

            // Font positions follow append order, not variable names: 0 font1, 1 font2, 2 font3, 3
            // font4, 4 font6, 5 font7, 6 font8, 7 font9. CellFormat.FontId uses these positions.
            Fonts fonts1 = new Fonts() { Count = 1U, KnownFonts = true };

            // Font 0 is the default body font, 11 point Calibri in theme color 1 from the minor
            // scheme. The default style and most cell formats use it.
            var font1 = new Font();
            var size = new FontSize() { Val = 11D };
            var color1 = new Color() { Theme = 1U };
            var fontName1 = new FontName() { Val = "Calibri" };
            var fontFamilyNumbering1 = new FontFamilyNumbering() { Val = 2 };
            var fontScheme1 = new FontScheme() { Val = FontSchemeValues.Minor };

            font1.Append(size);
            font1.Append(color1);
            font1.Append(fontName1);
            font1.Append(fontFamilyNumbering1);
            font1.Append(fontScheme1);

            // Font 1 is bold Calibri in theme color 1 with no FontSize element. Cell format 1 uses
            // it together with the header fill.
            var font2 = new Font(
                                new Bold(),
                                new Color() { Theme = 1U },
                                new FontName() { Val = "Calibri" },
                                new FontFamilyNumbering() { Val = 2 }
                                );

            // Font 2 is bold, underlined Calibri with Rgb "00008B" as given. Cell format 3 uses
            // it.
            var font3 = new Font(
                    new Bold(),
                    new Underline(),
                    new Color() { Rgb = "00008B" },
                    new FontName() { Val = "Calibri" },
                    new FontFamilyNumbering() { Val = 2 }
                    );

            // Font 3 is bold Calibri in ARGB 00FF4500, the same value the OrangeRed branches use.
            // Cell format 4 uses it.
            var font4 = new Font(
                    new Bold(),
                    new Color() { Rgb = "00FF4500" },
                    new FontName() { Val = "Calibri" },
                    new FontFamilyNumbering() { Val = 2 }
                    );

            // Font 4, sized 16 and bold. It sits at position 4 because it is the fifth font
            // appended, and cell format 5 points to it.
            var font6 = new Font(
                   new Bold(),
                   new FontName() { Val = "Calibri" },
                   new FontFamilyNumbering() { Val = 2 },
                   new FontSize() { Val = 16 });

            // Font 5, size 20, not bold. No cell format in this method points to FontId 5.
            var font7 = new Font(
                new FontName() { Val = "Calibri" },
                new FontFamilyNumbering() { Val = 2 },
                new FontSize() { Val = 20 });

            // Font 6, size 15, not bold. Cell format 6 uses it through FontId 6.
            var font8 = new Font(
                new FontName() { Val = "Calibri" },
                new FontFamilyNumbering() { Val = 2 },
                new FontSize() { Val = 15 });

            // Font 7 is bold Calibri in ARGB 808080 grey. Cell format 9 uses it.
            var font9 = new Font(
                  new Bold(),
                  new Color() { Rgb = "808080" },
                  new FontName() { Val = "Calibri" },
                  new FontFamilyNumbering() { Val = 2 }
                  );
            // Changing this append order shifts every FontId below. Inserting a font anywhere
            // except the end means renumbering the cell formats.
            fonts1.Append(font1);
            fonts1.Append(font2);
            fonts1.Append(font3);
            fonts1.Append(font4);
            fonts1.Append(font6);
            fonts1.Append(font7);
            fonts1.Append(font8);
            fonts1.Append(font9);

            // Fill positions are 0 none, 1 gray125, 2 header color, 3 row color, 4 yellow. Cell
            // formats refer to fills by these positions.
            Fills fills1 = new Fills() { Count = 5U };
            // The first two fills are None then Gray125, the entries SpreadsheetML readers expect
            // at fill positions 0 and 1. User fills therefore start at position 2.
            var fill1 = new Fill(new PatternFill() { PatternType = PatternValues.None });
            var fill2 = new Fill(new PatternFill() { PatternType = PatternValues.Gray125 });
            var fill3 = new Fill();
            // With a Solid pattern the cell is painted in the foreground color. The background
            // color below only matters for non-solid patterns.
            var patternFill1 = new PatternFill() { PatternType = PatternValues.Solid };
            ForegroundColor foregroundColor1 = null;
            // A null headerColor gives ARGB 00B0E0E6, the same value as the PowderBlue branch. A
            // non-null name with no matching branch, including an empty string, falls to the final
            // else and gives 00FFFFFF white.
            if (headerColor != null)
            {
                // Matching uses exact, case-sensitive string equality, so "WhiteSmoke" gives
                // 00F5F5F5 while "whitesmoke" matches nothing and ends up white. Each value has
                // eight hex digits: an alpha pair of 00, then red, green and blue. Example:
                // "Tomato" gives 00FF6347, so red FF, green 63, blue 47.
                if (headerColor == "WhiteSmoke")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00F5F5F5" };
                else if (headerColor == "Snow")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00FFFAFA" };
                else if (headerColor == "MistyRose")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00FFE4E1" };
                else if (headerColor == "Seashell")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00FFF5EE" };
                else if (headerColor == "Linen")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00FAF0E6" };
                else if (headerColor == "AntiqueWhite")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00FAEBD7" };
                else if (headerColor == "BlanchedAlmond")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00FFEBCD" };
                else if (headerColor == "PapayaWhip")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00FFEFD5" };
                else if (headerColor == "OldLace")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00FDF5E6" };
                else if (headerColor == "FloralWhite")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00FFFAF0" };
                else if (headerColor == "Cornsilk")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00FFF8DC" };
                else if (headerColor == "LemonChiffon")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00FFFACD" };
                else if (headerColor == "Beige")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00F5F5DC" };
                else if (headerColor == "LightGoldenrodYellow")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00FAFAD2" };
                else if (headerColor == "LightYellow")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00FFFFE0" };
                else if (headerColor == "Ivory")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00FFFFF0" };
                else if (headerColor == "MintCream")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00F5FFFA" };
                else if (headerColor == "Azure")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00F0FFFF" };
                else if (headerColor == "LightCyan")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00E0FFFF" };
                else if (headerColor == "AliceBlue")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00F0F8FF" };
                else if (headerColor == "Lavender")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00E6E6FA" };
                else if (headerColor == "GhostWhite")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00F8F8FF" };
                else if (headerColor == "LavenderBlush")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00FFF0F5" };
                else if (headerColor == "Gainsboro")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00DCDCDC" };
                else if (headerColor == "LightGrey")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00D3D3D3" };
                else if (headerColor == "PeachPuff")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00FFDAB9" };
                else if (headerColor == "Bisque")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00FFE4C4" };
                else if (headerColor == "NavajoWhite")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00FFDEAD" };
                else if (headerColor == "Moccasin")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00FFE4B5" };
                else if (headerColor == "Wheat")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00F5DEB3" };
                else if (headerColor == "Pink")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00FFC0CB" };
                else if (headerColor == "LightPink")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00FFB6C1" };
                else if (headerColor == "Silver")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00C0C0C0" };
                else if (headerColor == "LightGreen")
                    foregroundColor1 = new ForegroundColor() { Rgb = "0090EE90" };
                else if (headerColor == "PaleGreen")
                    foregroundColor1 = new ForegroundColor() { Rgb = "0098FB98" };
                else if (headerColor == "Aquamarine")
                    foregroundColor1 = new ForegroundColor() { Rgb = "007FFFD4" };
                else if (headerColor == "PowderBlue")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00B0E0E6" };
                else if (headerColor == "LightBlue")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00ADD8E6" };
                else if (headerColor == "SkyBlue")
                    foregroundColor1 = new ForegroundColor() { Rgb = "0087CEEB" };
                else if (headerColor == "LightSkyBlue")
                    foregroundColor1 = new ForegroundColor() { Rgb = "0087CEFA" };
                else if (headerColor == "LightSteelBlue")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00B0C4DE" };
                else if (headerColor == "HotPink")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00FF69B4" };
                else if (headerColor == "RosyBrown")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00BC8F8F" };
                else if (headerColor == "Tomato")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00FF6347" };
                else if (headerColor == "SandyBrown")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00F4A460" };
                else if (headerColor == "CornflowerBlue")
                    foregroundColor1 = new ForegroundColor() { Rgb = "006495ED" };
                else if (headerColor == "Red")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00FF0000" };
                else if (headerColor == "OrangeRed")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00FF4500" };
                else if (headerColor == "Orange")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00FFA500" };
                else if (headerColor == "GreenYellow")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00ADFF2F" };
                else if (headerColor == "Blue")
                    foregroundColor1 = new ForegroundColor() { Rgb = "000000FF" };
                else if (headerColor == "Chocolate")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00D2691E" };
                else if (headerColor == "LightSeaGreen")
                    foregroundColor1 = new ForegroundColor() { Rgb = "0020B2AA" };
                else if (headerColor == "Olive")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00808000" };
                else if (headerColor == "Green")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00008000" };
                else if (headerColor == "Black")
                    foregroundColor1 = new ForegroundColor() { Rgb = "00000000" };
                else
                    foregroundColor1 = new ForegroundColor() { Rgb = "00FFFFFF" };
            }
            else
                foregroundColor1 = new ForegroundColor() { Rgb = "00B0E0E6" };
            // The foreground must be appended before the background, because the patternFill
            // schema requires fgColor to come before bgColor.
            var backgroundColor1 = new BackgroundColor() { Indexed = 64U };
            // The color chosen in the chain above becomes this fill's foreground. foregroundColor1
            // is never null here, since each branch assigns it.
            patternFill1.Append(foregroundColor1);
            patternFill1.Append(backgroundColor1);
            fill3.Append(patternFill1);

            // Fill 3, the row fill, is built the same way as the header fill but from rowColor. It
            // is a separate chain, so the header and row colors can differ.
            var fill4 = new Fill();
            var patternFill3 = new PatternFill() { PatternType = PatternValues.Solid };
            ForegroundColor foregroundColor2 = null;
            // Same rules as the header chain. A null rowColor gives 00B0E0E6, and an unmatched
            // name gives 00FFFFFF. With rowColor "Azure" the row fill's foreground is 00F0FFFF.
            if (rowColor != null)
            {
                // This list holds the same names and values as the header chain, so both settings
                // accept the same names. A name added to only one chain is accepted there and
                // falls to white in the other.
                if (rowColor == "WhiteSmoke")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00F5F5F5" };
                else if (rowColor == "Snow")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00FFFAFA" };
                else if (rowColor == "MistyRose")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00FFE4E1" };
                else if (rowColor == "Seashell")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00FFF5EE" };
                else if (rowColor == "Linen")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00FAF0E6" };
                else if (rowColor == "AntiqueWhite")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00FAEBD7" };
                else if (rowColor == "BlanchedAlmond")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00FFEBCD" };
                else if (rowColor == "PapayaWhip")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00FFEFD5" };
                else if (rowColor == "OldLace")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00FDF5E6" };
                else if (rowColor == "FloralWhite")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00FFFAF0" };
                else if (rowColor == "Cornsilk")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00FFF8DC" };
                else if (rowColor == "LemonChiffon")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00FFFACD" };
                else if (rowColor == "Beige")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00F5F5DC" };
                else if (rowColor == "LightGoldenrodYellow")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00FAFAD2" };
                else if (rowColor == "LightYellow")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00FFFFE0" };
                else if (rowColor == "Ivory")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00FFFFF0" };
                else if (rowColor == "MintCream")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00F5FFFA" };
                else if (rowColor == "Azure")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00F0FFFF" };
                else if (rowColor == "LightCyan")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00E0FFFF" };
                else if (rowColor == "AliceBlue")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00F0F8FF" };
                else if (rowColor == "Lavender")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00E6E6FA" };
                else if (rowColor == "GhostWhite")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00F8F8FF" };
                else if (rowColor == "LavenderBlush")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00FFF0F5" };
                else if (rowColor == "Gainsboro")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00DCDCDC" };
                else if (rowColor == "LightGrey")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00D3D3D3" };
                else if (rowColor == "PeachPuff")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00FFDAB9" };
                else if (rowColor == "Bisque")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00FFE4C4" };
                else if (rowColor == "NavajoWhite")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00FFDEAD" };
                else if (rowColor == "Moccasin")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00FFE4B5" };
                else if (rowColor == "Wheat")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00F5DEB3" };
                else if (rowColor == "Pink")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00FFC0CB" };
                else if (rowColor == "LightPink")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00FFB6C1" };
                else if (rowColor == "Silver")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00C0C0C0" };
                else if (rowColor == "LightGreen")
                    foregroundColor2 = new ForegroundColor() { Rgb = "0090EE90" };
                else if (rowColor == "PaleGreen")
                    foregroundColor2 = new ForegroundColor() { Rgb = "0098FB98" };
                else if (rowColor == "Aquamarine")
                    foregroundColor2 = new ForegroundColor() { Rgb = "007FFFD4" };
                else if (rowColor == "PowderBlue")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00B0E0E6" };
                else if (rowColor == "LightBlue")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00ADD8E6" };
                else if (rowColor == "SkyBlue")
                    foregroundColor2 = new ForegroundColor() { Rgb = "0087CEEB" };
                else if (rowColor == "LightSkyBlue")
                    foregroundColor2 = new ForegroundColor() { Rgb = "0087CEFA" };
                else if (rowColor == "LightSteelBlue")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00B0C4DE" };
                else if (rowColor == "HotPink")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00FF69B4" };
                else if (rowColor == "RosyBrown")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00BC8F8F" };
                else if (rowColor == "Tomato")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00FF6347" };
                else if (rowColor == "SandyBrown")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00F4A460" };
                else if (rowColor == "CornflowerBlue")
                    foregroundColor2 = new ForegroundColor() { Rgb = "006495ED" };
                else if (rowColor == "Red")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00FF0000" };
                else if (rowColor == "OrangeRed")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00FF4500" };
                else if (rowColor == "Orange")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00FFA500" };
                else if (rowColor == "GreenYellow")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00ADFF2F" };
                else if (rowColor == "Blue")
                    foregroundColor2 = new ForegroundColor() { Rgb = "000000FF" };
                else if (rowColor == "Chocolate")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00D2691E" };
                else if (rowColor == "LightSeaGreen")
                    foregroundColor2 = new ForegroundColor() { Rgb = "0020B2AA" };
                else if (rowColor == "Olive")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00808000" };
                else if (rowColor == "Green")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00008000" };
                else if (rowColor == "Black")
                    foregroundColor2 = new ForegroundColor() { Rgb = "00000000" };
                else
                    foregroundColor2 = new ForegroundColor() { Rgb = "00FFFFFF" };
            }
            else
                foregroundColor2 = new ForegroundColor() { Rgb = "00B0E0E6" };
            // Under the Solid pattern set above, this orange background isn't what the cell shows.
            // The foreground chosen from rowColor is.
            var backgroundColor2 = new BackgroundColor() { Rgb = "00FFA500" };
            patternFill3.Append(foregroundColor2);
            patternFill3.Append(backgroundColor2);
            fill4.Append(patternFill3);

            // Fill 4 is a fixed solid yellow, FFFFFF00, with alpha FF. No cell format in this
            // method refers to FillId 4.
            var fill5 = new Fill();
            var patternFill4 = new PatternFill() { PatternType = PatternValues.Solid };
            var foregroundColor4 = new ForegroundColor() { Rgb = "FFFFFF00" };
            var backgroundColor4 = new BackgroundColor() { Indexed = 64U };
            patternFill4.Append(foregroundColor4);
            patternFill4.Append(backgroundColor4);
            fill5.Append(patternFill4);

            // These appends fix fill positions 0 to 4. Moving fill3 or fill4 would swap the header
            // and row colors in every cell format that uses FillId 2 or 3.
            fills1.Append(fill1);
            fills1.Append(fill2);
            fills1.Append(fill3);
            fills1.Append(fill4);
            fills1.Append(fill5);

            // Border positions follow this append order: 0 border2, 1 border1, 2 border3, 3
            // border4. The variable names don't match their positions.
            Borders borders1 = new Borders() { Count = 1U };
            // Position 1: thin left, right, top and bottom. Cell format 1, used with the header
            // fill and bold font, refers to it.
            var border1 = new Border(
                            new LeftBorder() { Style = BorderStyleValues.Thin },
                            new RightBorder() { Style = BorderStyleValues.Thin },
                            new TopBorder() { Style = BorderStyleValues.Thin },
                            new BottomBorder() { Style = BorderStyleValues.Thin }
                            );
            // Position 0: thin on all four sides plus an empty diagonal element, so any cell
            // format with BorderId 0, including the default, draws a thin box.
            var border2 = new Border();
            var leftBorder1 = new LeftBorder() { Style = BorderStyleValues.Thin };
            var rightBorder1 = new RightBorder() { Style = BorderStyleValues.Thin };
            var topBorder1 = new TopBorder() { Style = BorderStyleValues.Thin };
            var bottomBorder1 = new BottomBorder() { Style = BorderStyleValues.Thin };
            var diagonalBorder1 = new DiagonalBorder();
            border2.Append(leftBorder1);
            border2.Append(rightBorder1);
            border2.Append(topBorder1);
            border2.Append(bottomBorder1);
            border2.Append(diagonalBorder1);

            // Position 2: thin left, right and bottom with no top edge. Cell format 8 uses it with
            // the row fill.
            var border3 = new Border(
                        new LeftBorder() { Style = BorderStyleValues.Thin },
                        new RightBorder() { Style = BorderStyleValues.Thin },
                        new BottomBorder() { Style = BorderStyleValues.Thin }
                        );

            // Position 3: thin right and bottom edges only. Cell format 7 uses it.
            var border4 = new Border(
                               new RightBorder() { Style = BorderStyleValues.Thin },
                               new BottomBorder() { Style = BorderStyleValues.Thin }
                               );

            // border2 goes in first, which makes the four-sided box with a diagonal element the
            // BorderId 0 border.
            borders1.Append(border2);
            borders1.Append(border1);
            borders1.Append(border3);
            borders1.Append(border4);

            // This one master format, at position 0, is what each CellFormat's FormatId 0 and the
            // Normal cell style point to. It uses font, fill and border 0.
            CellStyleFormats cellStyleFormats1 = new CellStyleFormats() { Count = 1U };
            var cellFormat1 = new CellFormat() { NumberFormatId = 0U, FontId = 0U, FillId = 0U, BorderId = 0U };
            cellStyleFormats1.Append(cellFormat1);

            // Cell format positions are what a cell's style index selects, counted in the order
            // they are appended below: 0 cellFormat2 through 9 cellFormat12.
            CellFormats cellFormats1 = new CellFormats() { Count = 4U };
            // Position 0 is the format for cells with no style index: default font, no fill, and
            // border 0.
            var cellFormat2 = new CellFormat() { NumberFormatId = 0U, FontId = 0U, FillId = 0U, BorderId = 0U, FormatId = 0U };
            // Position 1 combines bold font 1, the header fill (FillId 2) and the four-sided
            // border (BorderId 1). ApplyFill and ApplyBorder mark these as set on the cell rather
            // than taken from the master format.
            var cellFormat4 = new CellFormat() { NumberFormatId = 0U, FontId = 1U, FillId = 2U, BorderId = 1U, FormatId = 0U, ApplyFill = true, ApplyBorder = true };
            // Position 2 applies the row fill (FillId 3) with the default font and border 0.
            var cellFormat5 = new CellFormat() { NumberFormatId = 0U, FontId = 0U, FillId = 3U, BorderId = 0U, FormatId = 0U, ApplyFill = true };
            // Positions 3 to 6 each choose a font (2, 3, 4 and 6) and set no FillId. Their only
            // difference is the font.
            var cellFormat6 = new CellFormat() { NumberFormatId = 0U, FontId = 2U, BorderId = 0U, FormatId = 0U, ApplyFill = true };
            var cellFormat7 = new CellFormat() { NumberFormatId = 0U, FontId = 3U, BorderId = 0U, FormatId = 0U, ApplyFill = true };
            var cellFormat8 = new CellFormat() { NumberFormatId = 0U, FontId = 4U, BorderId = 0U, FormatId = 0U, ApplyFill = true };
            // FontId 6 is font8 at size 15, since font positions follow append order.
            var cellFormat9 = new CellFormat() { NumberFormatId = 0U, FontId = 6U, BorderId = 0U, FormatId = 0U, ApplyFill = true };
            // Position 7 uses the default font with border 3, thin right and bottom edges only.
            var cellFormat10 = new CellFormat() { NumberFormatId = 0U, FontId = 0U, BorderId = 3U, FormatId = 0U, ApplyFill = true };
            // Position 8 joins the row fill with border 2, thin on every side but the top.
            var cellFormat11 = new CellFormat() { NumberFormatId = 0U, FontId = 0U, FillId = 3U, BorderId = 2U, FormatId = 0U, ApplyFill = true };
            // Position 9 uses the grey bold font at FontId 7 with fill 0, which is no fill.
            var cellFormat12 = new CellFormat() { NumberFormatId = 0U, FontId = 7U, FillId = 0U, BorderId = 0U, FormatId = 0U, ApplyFill = true };
            // Appending cellFormat4 directly after cellFormat2 puts it at position 1, not 4. Code
            // that sets a cell's style index relies on this order.
            cellFormats1.Append(cellFormat2);
            cellFormats1.Append(cellFormat4);
            cellFormats1.Append(cellFormat5);
            cellFormats1.Append(cellFormat6);
            cellFormats1.Append(cellFormat7);
            cellFormats1.Append(cellFormat8);
            cellFormats1.Append(cellFormat9);
            cellFormats1.Append(cellFormat10);
            cellFormats1.Append(cellFormat11);
            cellFormats1.Append(cellFormat12);

            // The single built-in Normal style points at master format 0, which gives the workbook
            // its default style.
            CellStyles cellStyles1 = new CellStyles() { Count = 1U };
            var cellStyle1 = new CellStyle() { Name = "Normal", FormatId = 0U, BuiltinId = 0U };

            cellStyles1.Append(cellStyle1);
            // No differential formats or custom table styles are defined. The table style names
            // only set defaults for tables and pivots created later in the workbook.
            DifferentialFormats differentialFormats1 = new DifferentialFormats() { Count = 0U };
            TableStyles tableStyles1 = new TableStyles() { Count = 0U, DefaultTableStyle = "TableStyleMedium2", DefaultPivotStyle = "PivotStyleMedium9" };

            // Holds one extension element with its Uri set. No child content is added to it here.
            StylesheetExtensionList stylesheetExtensionList1 = new StylesheetExtensionList();

            var stylesheetExtension1 = new StylesheetExtension() { Uri = "{EB79DEF2-80B8-43e5-95BD-54CBDDF9020C}" };

            stylesheetExtensionList1.Append(stylesheetExtension1);

            // Parts are appended in the order the SpreadsheetML schema requires: fonts, fills,
            // borders, cellStyleXfs, cellXfs, cellStyles, dxfs, tableStyles, then extLst.
            // Appending them in another order produces a styles part that doesn't match the
            // schema.
            stylesheet1.Append(fonts1);
            stylesheet1.Append(fills1);
            stylesheet1.Append(borders1);
            stylesheet1.Append(cellStyleFormats1);
            stylesheet1.Append(cellFormats1);
            stylesheet1.Append(cellStyles1);
            stylesheet1.Append(differentialFormats1);
            stylesheet1.Append(tableStyles1);
            stylesheet1.Append(stylesheetExtensionList1);

            // The tree is returned unattached and unsaved. The caller must give it to a workbook
            // styles part and save that part.
            return stylesheet1;
        }
    }
}
