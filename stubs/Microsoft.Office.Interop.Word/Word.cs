// Stand-in for Microsoft Word's interop assembly (Microsoft.Office.Interop.Word), which NuGet does not serve and
// which needs Word itself: only the members EmailSms's WordInterop calls. A document is worked on as a copy of
// its file. For a .docx (an Open XML package) DocumentFormat.OpenXml does the work: the mail merge fills the
// MERGEFIELDs from the tab-separated data source (a header line, then one data line), pictures are embedded at
// a bookmark or beside a shape, and field codes can be read and changed. Other formats are carried unchanged.
// PDF export runs LibreOffice (soffice) headless. Fields.Update puts the picture of its file into each INCLUDEPICTURE
// field and leaves other field results as stored; windows, printing, alerts and the printer only keep the values
// they are given.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DW = DocumentFormat.OpenXml.Drawing.Wordprocessing;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace Microsoft.Office.Interop.Word
{
    public enum WdSaveOptions { wdDoNotSaveChanges, wdSaveChanges, wdPromptToSaveChanges }
    public enum WdOpenFormat { wdOpenFormatAuto, wdOpenFormatText }
    public enum WdMailMergeDestination { wdSendToNewDocument, wdSendToPrinter }
    public enum WdFieldType { wdFieldEmpty, wdFieldMergeField, wdFieldIncludePicture }
    public enum WdExportFormat { wdExportFormatPDF, wdExportFormatXPS }
    public enum WdExportOptimizeFor { wdExportOptimizeForPrint, wdExportOptimizeForOnScreen }
    public enum WdExportRange { wdExportAllDocument }
    public enum WdExportItem { wdExportDocumentContent }
    public enum WdExportCreateBookmarks { wdExportCreateNoBookmarks }
    public enum WdAlertLevel { wdAlertsNone, wdAlertsAll }
    public enum WdViewType { wdPrintView }
    public enum WdInlineShapeType { wdInlineShapePicture, wdInlineShapeLinkedPicture }

    [ProgId("Word.Application")]
    public class Application
    {
        public Application() { Documents = new Documents(this); }

        public Documents Documents { get; }
        public bool Visible { get; set; }
        public WdAlertLevel DisplayAlerts { get; set; } = WdAlertLevel.wdAlertsAll;
        public string ActivePrinter { get; set; } = "";
        public Template NormalTemplate { get; } = new Template();

        public Document ActiveDocument
        {
            get
            {
                if (Documents.Count == 0) throw new COMException("This command is not available because no document is open.");
                return Documents.Items[Documents.Count - 1];
            }
        }

        /// <summary>
        /// With no document open this stub gives null, unlike Word, which raises the same COM error
        /// as ActiveDocument does above.
        /// </summary>
        public Window ActiveWindow => Documents.Count == 0 ? null : ActiveDocument.Window;

        /// <summary>
        /// SaveChanges is passed to Close, which ignores it, so each document is dropped unsaved;
        /// Word's Quit saves or prompts according to SaveChanges before it exits.
        /// </summary>
        public void Quit(object SaveChanges = null)
        {
            foreach (var doc in Documents) doc.Close(SaveChanges);
        }
    }

    public class Template { public bool Saved { get; set; } }

    public class Window
    {
        public View View { get; } = new View();
        /// <summary>
        /// Always 0 in this stub, unlike Word, which returns the window's real handle.
        /// </summary>
        public int Hwnd => 0;
    }

    public class View { public WdViewType Type { get; set; } }

    public class Documents : IEnumerable<Document>
    {
        private readonly Application _app;
        internal readonly List<Document> Items = new List<Document>();

        internal Documents(Application app) { _app = app; }

        public int Count => Items.Count;

        /// <summary>
        /// Only FileName is used. ReadOnly, the passwords and the other arguments are ignored,
        /// whereas Word honours them, for example by opening the file read-only or decrypting it
        /// with the password.
        /// </summary>
        public Document Open(object FileName, object ConfirmConversions = null, object ReadOnly = null, object AddToRecentFiles = null,
                             object PasswordDocument = null, object PasswordTemplate = null, object Revert = null)
        {
            var path = Convert.ToString(FileName);
            if (!File.Exists(path)) throw new COMException($"Sorry, we couldn't find your file. ({path})");
            var doc = new Document(_app, path, path);
            Items.Add(doc);
            return doc;
        }

        public IEnumerator<Document> GetEnumerator() => Items.ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class _Document
    {
        internal readonly Application App;
        internal readonly string WorkFile;
        internal readonly Window Window = new Window();

        internal _Document(Application app, string fullName, string copyFrom)
        {
            App = app;
            FullName = fullName;
            WorkFile = Path.Combine(Path.GetTempPath(), $"word-{Guid.NewGuid():N}{Path.GetExtension(copyFrom)}");
            File.Copy(copyFrom, WorkFile);
            File.SetAttributes(WorkFile, FileAttributes.Normal);
            MailMerge = new MailMerge(this);
        }

        public string FullName { get; private set; }
        public bool Saved { get; set; }
        public MailMerge MailMerge { get; }
        public Fields Fields => new Fields(this);
        public Shapes Shapes => new Shapes(this);
        public InlineShapes InlineShapes => new InlineShapes(this);
        public Bookmarks Bookmarks => new Bookmarks(this);

        /// <summary>True when the file is an Open XML package (a zip), which the OpenXml SDK can change.</summary>
        internal bool IsOpenXml
        {
            get
            {
                var head = new byte[2];
                using (var fs = File.OpenRead(WorkFile)) fs.Read(head, 0, 2);
                return head[0] == (byte)'P' && head[1] == (byte)'K';
            }
        }

        internal T Read<T>(Func<WordprocessingDocument, T> read)
        {
            if (!IsOpenXml) return read(null);
            using (var doc = WordprocessingDocument.Open(WorkFile, false)) return read(doc);
        }

        internal void Edit(Action<WordprocessingDocument> edit)
        {
            if (!IsOpenXml) throw new COMException($"This stand-in can only change Open XML documents ({FullName}).");
            using (var doc = WordprocessingDocument.Open(WorkFile, true)) edit(doc);
            Saved = false;
        }

        public void Close(object SaveChanges = null)
        {
            // The document is removed and its temporary copy deleted without saving, whatever
            // SaveChanges says. Word saves it on wdSaveChanges and asks on wdPromptToSaveChanges.
            App.Documents.Items.Remove((Document)this);
            try { File.Delete(WorkFile); } catch (IOException) { }
        }

        public void SaveAs(object FileName)
        {
            var path = Convert.ToString(FileName);
            File.Copy(WorkFile, path, true);
            FullName = path;
            Saved = true;
        }

        /// <summary>
        /// Does nothing in this stub; Word sends the document to the active printer.
        /// </summary>
        public void PrintOut(object Background = null) { }

        /// <summary>
        /// Only PDF is produced, and every parameter after ExportFormat is ignored (range, item,
        /// bookmarks, opening after export). Word also writes XPS and honours those parameters. The
        /// conversion needs LibreOffice's soffice to be found on the path.
        /// </summary>
        public void ExportAsFixedFormat(string OutputFileName, WdExportFormat ExportFormat, bool OpenAfterExport = false,
                                        WdExportOptimizeFor OptimizeFor = WdExportOptimizeFor.wdExportOptimizeForPrint,
                                        WdExportRange Range = WdExportRange.wdExportAllDocument, int From = 1, int To = 1,
                                        WdExportItem Item = WdExportItem.wdExportDocumentContent, bool IncludeDocProps = false,
                                        bool KeepIRM = true, WdExportCreateBookmarks CreateBookmarks = WdExportCreateBookmarks.wdExportCreateNoBookmarks,
                                        bool DocStructureTags = true, bool BitmapMissingFonts = true, bool UseISO19005_1 = false)
        {
            if (ExportFormat != WdExportFormat.wdExportFormatPDF) throw new COMException("Only PDF export is available here.");
            var outDir = Path.Combine(Path.GetTempPath(), $"word-pdf-{Guid.NewGuid():N}");
            Directory.CreateDirectory(outDir);
            try
            {
                // Each process keeps its own LibreOffice profile, so two conversions at once do not lock each other out.
                var profile = new Uri(Path.Combine(Path.GetTempPath(), $"word-standin-lo-{Process.GetCurrentProcess().Id}")).AbsoluteUri;
                var psi = new ProcessStartInfo("soffice", $"-env:UserInstallation={profile} --headless --convert-to pdf --outdir \"{outDir}\" \"{WorkFile}\"")
                {
                    UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true
                };
                string output;
                using (var p = Process.Start(psi))
                {
                    output = p.StandardOutput.ReadToEnd() + p.StandardError.ReadToEnd();
                    p.WaitForExit();
                }
                var pdf = Path.Combine(outDir, Path.GetFileNameWithoutExtension(WorkFile) + ".pdf");
                if (!File.Exists(pdf)) throw new COMException($"The export to PDF failed: {output.Trim()}");
                File.Copy(pdf, OutputFileName, true);
            }
            finally
            {
                Directory.Delete(outDir, true);
            }
        }
    }

    public class Document : _Document
    {
        internal Document(Application app, string fullName, string copyFrom) : base(app, fullName, copyFrom) { }
    }

    public class MailMerge
    {
        private readonly _Document _doc;

        internal MailMerge(_Document doc) { _doc = doc; }

        public MailMergeDataSource DataSource { get; } = new MailMergeDataSource();
        public WdMailMergeDestination Destination { get; set; }

        public void OpenDataSource(string Name, object Format = null, object ConfirmConversions = null)
        {
            if (!File.Exists(Name)) throw new COMException($"Word was unable to open the data source. ({Name})");
            DataSource.Name = Name;
        }

        /// <summary>Makes a new document from this one with each MERGEFIELD replaced by its value; it becomes the active document.</summary>
        public void Execute(object Pause = null)
        {
            // Only the header line and the first data line of a tab-separated file are used, and
            // Destination and Pause are ignored, so wdSendToPrinter still gives a new document.
            // Word merges every record of many data source formats and prints when asked. A
            // document that is not Open XML comes out as an unchanged copy.
            if (DataSource.Name == null) throw new COMException("This document is not a mail merge main document: it has no data source.");
            var lines = File.ReadAllLines(DataSource.Name, Encoding.UTF8);
            var names = lines[0].Split('\t');
            var values = lines.Length > 1 ? lines[1].Split('\t') : new string[0];
            var data = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            for (var i = 0; i < names.Length; i++) data[names[i]] = i < values.Length ? values[i] : "";

            var merged = new Document(_doc.App, $"Mail Merge Result {_doc.App.Documents.Count + 1}", _doc.WorkFile);
            if (merged.IsOpenXml)
            {
                merged.Edit(wd =>
                {
                    foreach (var field in FieldSpan.FindAll(wd))
                    {
                        var m = Regex.Match(field.Instruction, "^\\s*MERGEFIELD\\s+(\"([^\"]*)\"|(\\S+))", RegexOptions.IgnoreCase);
                        if (!m.Success) continue;
                        var name = m.Groups[2].Success ? m.Groups[2].Value : m.Groups[3].Value;
                        field.ReplaceWithText(data.TryGetValue(name, out var v) ? v : "");
                    }
                });
            }
            _doc.App.Documents.Items.Add(merged);
        }
    }

    public class MailMergeDataSource { public string Name { get; internal set; } }

    /// <summary>A range is where something stands in a document; Locate finds the element an insertion goes after.</summary>
    public class Range
    {
        private readonly Func<string> _get;
        private readonly Action<string> _set;
        internal readonly Func<WordprocessingDocument, OpenXmlElement> Locate;

        internal Range(Func<WordprocessingDocument, OpenXmlElement> locate, Func<string> get = null, Action<string> set = null)
        {
            Locate = locate; _get = get; _set = set;
        }

        public string Text
        {
            // Text exists only for field codes here; a bookmark's or picture's range throws,
            // whereas Word returns the text the range covers.
            get => _get != null ? _get() : throw new NotSupportedException("This range has no text here.");
            set { if (_set == null) throw new NotSupportedException("This range has no text here."); _set(value); }
        }
    }

    /// <summary>One top-level field of the document: a w:fldSimple, or the runs from a begin to its end field character.</summary>
    internal class FieldSpan
    {
        internal W.SimpleField Simple;
        internal readonly List<W.Run> Runs = new List<W.Run>();
        internal readonly List<W.FieldCode> Codes = new List<W.FieldCode>();

        internal string Instruction => Simple != null ? Simple.Instruction?.Value ?? "" : string.Concat(Codes.Select(c => c.Text));

        internal static IEnumerable<OpenXmlPartRootElement> Roots(WordprocessingDocument wd)
        {
            var main = wd.MainDocumentPart;
            yield return main.Document;
            foreach (var h in main.HeaderParts) yield return h.Header;
            foreach (var f in main.FooterParts) yield return f.Footer;
        }

        internal static List<FieldSpan> FindAll(WordprocessingDocument wd)
        {
            var spans = new List<FieldSpan>();
            foreach (var root in Roots(wd))
            {
                FieldSpan open = null;
                var depth = 0;
                foreach (var el in root.Descendants().Where(e => e is W.SimpleField || e is W.Run).ToList())
                {
                    if (el is W.SimpleField sf)
                    {
                        if (depth == 0 && !sf.Ancestors<W.SimpleField>().Any()) spans.Add(new FieldSpan { Simple = sf });
                        continue;
                    }
                    var run = (W.Run)el;
                    if (run.Ancestors<W.SimpleField>().Any()) continue;
                    var fc = run.GetFirstChild<W.FieldChar>();
                    if (fc?.FieldCharType?.Value == W.FieldCharValues.Begin && depth++ == 0) spans.Add(open = new FieldSpan());
                    if (open == null) continue;
                    open.Runs.Add(run);
                    if (depth == 1) open.Codes.AddRange(run.Elements<W.FieldCode>());
                    if (fc?.FieldCharType?.Value == W.FieldCharValues.End && --depth == 0) open = null;
                }
            }
            return spans;
        }

        internal void ReplaceWithText(string text)
        {
            var first = Simple != null ? (OpenXmlElement)Simple : Runs[0];
            var props = (Simple != null ? Simple.Descendants<W.RunProperties>().FirstOrDefault()
                                        : Runs.SkipWhile(r => r.GetFirstChild<W.FieldChar>()?.FieldCharType?.Value != W.FieldCharValues.Separate)
                                              .Skip(1).Select(r => r.RunProperties).FirstOrDefault(p => p != null) ?? Runs[0].RunProperties);
            var run = new W.Run();
            if (props != null) run.Append(props.CloneNode(true));
            run.Append(new W.Text(text) { Space = SpaceProcessingModeValues.Preserve });
            first.InsertBeforeSelf(run);
            if (Simple != null) Simple.Remove(); else Runs.ForEach(r => r.Remove());
        }

        internal void SetInstruction(string text)
        {
            if (Simple != null) { Simple.Instruction = text; return; }
            for (var i = 0; i < Codes.Count; i++) Codes[i].Text = i == 0 ? text : "";
        }

        /// <summary>Makes the run the field's result, in place of the result it had; the field stays.</summary>
        internal void SetResult(W.Run result)
        {
            if (Simple != null) { Simple.RemoveAllChildren(); Simple.Append(result); return; }
            var depth = 0;
            var separate = Runs.FindIndex(r =>
            {
                var type = r.GetFirstChild<W.FieldChar>()?.FieldCharType?.Value;
                if (type == W.FieldCharValues.Begin) depth++;
                if (type == W.FieldCharValues.End) depth--;
                return depth == 1 && type == W.FieldCharValues.Separate;
            });
            var end = Runs[Runs.Count - 1];
            if (separate < 0) end.InsertBeforeSelf(new W.Run(new W.FieldChar { FieldCharType = W.FieldCharValues.Separate }));
            else Runs.Skip(separate + 1).Take(Runs.Count - separate - 2).ToList().ForEach(r => r.Remove());
            end.InsertBeforeSelf(result);
        }
    }

    public class Fields : IEnumerable<Field>
    {
        private readonly _Document _doc;
        internal Fields(_Document doc) { _doc = doc; }

        /// <summary>
        /// As Word does for the main document's fields: each INCLUDEPICTURE field whose file is there gets the picture as
        /// its result. The file name's doubled backslashes (as field codes write one) and single ones are path separators.
        /// Other fields keep their results.
        /// </summary>
        public int Update()
        {
            if (!_doc.IsOpenXml) return 0;
            _doc.Edit(wd =>
            {
                foreach (var field in FieldSpan.FindAll(wd).Where(f => (f.Simple ?? (OpenXmlElement)f.Runs[0]).Ancestors<W.Body>().Any()))
                {
                    var m = Regex.Match(field.Instruction, "^\\s*INCLUDEPICTURE\\s+(\"([^\"]*)\"|(\\S+))", RegexOptions.IgnoreCase);
                    if (!m.Success) continue;
                    var file = Regex.Replace(m.Groups[2].Success ? m.Groups[2].Value : m.Groups[3].Value, @"\\\\?", Path.DirectorySeparatorChar.ToString());
                    if (File.Exists(file)) field.SetResult(new W.Run(Pictures.NewDrawing(wd.MainDocumentPart, file)));
                }
            });
            return 0;
        }

        public IEnumerator<Field> GetEnumerator()
        {
            var count = _doc.Read(wd => wd == null ? 0 : FieldSpan.FindAll(wd).Count);
            return Enumerable.Range(0, count).Select(i => new Field(_doc, i)).ToList().GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class Field
    {
        private readonly _Document _doc;
        private readonly int _index;

        internal Field(_Document doc, int index)
        {
            _doc = doc;
            _index = index;
            Code = new Range(null,
                () => _doc.Read(wd => FieldSpan.FindAll(wd)[_index].Instruction),
                text => _doc.Edit(wd => FieldSpan.FindAll(wd)[_index].SetInstruction(text)));
        }

        public Range Code { get; }

        public WdFieldType Type
        {
            get
            {
                // Only MERGEFIELD and INCLUDEPICTURE are told apart, and every other field reads
                // as wdFieldEmpty; Word reports each field's own type, such as wdFieldDate for
                // DATE.
                var word = Code.Text.Trim().Split(' ')[0].ToUpperInvariant();
                return word == "MERGEFIELD" ? WdFieldType.wdFieldMergeField
                     : word == "INCLUDEPICTURE" ? WdFieldType.wdFieldIncludePicture
                     : WdFieldType.wdFieldEmpty;
            }
        }
    }

    public class Bookmarks
    {
        private readonly _Document _doc;
        internal Bookmarks(_Document doc) { _doc = doc; }

        private static IEnumerable<W.BookmarkStart> All(WordprocessingDocument wd) =>
            wd == null ? Enumerable.Empty<W.BookmarkStart>()
                       : wd.MainDocumentPart.Document.Descendants<W.BookmarkStart>().Where(b => !(b.Name?.Value ?? "_").StartsWith("_"));

        /// <summary>Hidden bookmarks (names starting with "_") are not counted, as in Word.</summary>
        public int Count => _doc.Read(wd => All(wd).Count());

        public bool Exists(string Name) => _doc.Read(wd => All(wd).Any(b => b.Name == Name));

        public Bookmark this[object Index]
        {
            get
            {
                var name = Convert.ToString(Index);
                if (!Exists(name)) throw new COMException($"The requested member of the collection does not exist. ({name})");
                return new Bookmark(name, new Range(wd => All(wd).First(b => b.Name == name)));
            }
        }
    }

    public class Bookmark
    {
        internal Bookmark(string name, Range range) { Name = name; Range = range; }
        public string Name { get; }
        public Range Range { get; }
    }

    public class LinkFormat
    {
        public string SourceFullName { get; internal set; }
        public string SourcePath => Path.GetDirectoryName(SourceFullName) ?? "";
    }

    /// <summary>Finds the pictures of the main document and puts new ones in, each picture known by its drawing id.</summary>
    internal static class Pictures
    {
        internal static List<W.Drawing> Find(_Document doc, bool anchored) =>
            doc.Read(wd => wd == null ? new List<W.Drawing>()
                : wd.MainDocumentPart.Document.Descendants<W.Drawing>()
                    .Where(d => anchored ? d.GetFirstChild<DW.Anchor>() != null : d.GetFirstChild<DW.Inline>() != null).ToList());

        internal static uint Id(W.Drawing d) => d.Descendants<DW.DocProperties>().First().Id.Value;

        internal static W.Drawing ById(WordprocessingDocument wd, uint id) =>
            wd.MainDocumentPart.Document.Descendants<W.Drawing>().First(d => Id(d) == id);

        internal static LinkFormat Link(_Document doc, W.Drawing d)
        {
            var blip = d.Descendants<DocumentFormat.OpenXml.Drawing.Blip>().FirstOrDefault();
            var relId = blip?.Link?.Value;
            if (string.IsNullOrEmpty(relId)) return null;
            var target = doc.Read(wd => wd.MainDocumentPart.ExternalRelationships.FirstOrDefault(r => r.Id == relId)?.Uri);
            return target == null ? null : new LinkFormat { SourceFullName = target.IsAbsoluteUri && target.IsFile ? target.LocalPath : target.OriginalString };
        }

        internal static Range RangeOf(_Document doc, uint id) => new Range(wd => ById(wd, id).Ancestors<W.Run>().First());

        internal static void Delete(_Document doc, uint id) => doc.Edit(wd =>
        {
            var d = ById(wd, id);
            var run = d.Ancestors<W.Run>().FirstOrDefault();
            if (run != null && run.ChildElements.All(c => c is W.Drawing || c is W.RunProperties)) run.Remove(); else d.Remove();
        });

        /// <summary>Embeds the picture file as an inline picture after the range (at the end of the body when there is none).</summary>
        internal static uint Add(_Document doc, string fileName, Range range, long? cxEmu = null, long? cyEmu = null)
        {
            uint newId = 0;
            doc.Edit(wd =>
            {
                var main = wd.MainDocumentPart;
                var drawing = NewDrawing(main, fileName, cxEmu, cyEmu);
                newId = Id(drawing);
                var run = new W.Run(drawing);
                var at = range?.Locate(wd);
                if (at == null)
                    main.Document.Body.InsertBefore(new W.Paragraph(run), main.Document.Body.GetFirstChild<W.SectionProperties>());
                else if (at is W.Paragraph)
                    at.AppendChild(run);
                else if (at.Parent is W.Body)
                    at.InsertAfterSelf(new W.Paragraph(run));
                else
                    at.InsertAfterSelf(run);
            });
            return newId;
        }

        /// <summary>Embeds the picture file in the main document and returns the inline drawing of it, at its own size when none is given.</summary>
        internal static W.Drawing NewDrawing(MainDocumentPart main, string fileName, long? cxEmu = null, long? cyEmu = null)
        {
            string contentType;
            switch (Path.GetExtension(fileName).ToLowerInvariant())
            {
                case ".png": contentType = "image/png"; break;
                case ".gif": contentType = "image/gif"; break;
                case ".bmp": contentType = "image/bmp"; break;
                default: contentType = "image/jpeg"; break;
            }
            var part = main.AddImagePart(contentType);
            using (var fs = File.OpenRead(fileName)) part.FeedData(fs);
            long cx, cy;
            using (var img = System.Drawing.Image.FromFile(fileName))
            {
                // A picture that gives no resolution (as Mono writes a JPEG) is 96 dpi, as in Word.
                cx = cxEmu ?? (long)(img.Width * 914400L / (img.HorizontalResolution > 0 ? img.HorizontalResolution : 96));
                cy = cyEmu ?? (long)(img.Height * 914400L / (img.VerticalResolution > 0 ? img.VerticalResolution : 96));
            }
            var newId = main.Document.Descendants<DW.DocProperties>().Select(p => p.Id.Value).DefaultIfEmpty(0u).Max() + 1;
            var name = System.Security.SecurityElement.Escape(Path.GetFileName(fileName));
            return new W.Drawing(
                "<w:drawing xmlns:w=\"http://schemas.openxmlformats.org/wordprocessingml/2006/main\"" +
                " xmlns:wp=\"http://schemas.openxmlformats.org/drawingml/2006/wordprocessingDrawing\"" +
                " xmlns:a=\"http://schemas.openxmlformats.org/drawingml/2006/main\"" +
                " xmlns:pic=\"http://schemas.openxmlformats.org/drawingml/2006/picture\"" +
                " xmlns:r=\"http://schemas.openxmlformats.org/officeDocument/2006/relationships\">" +
                $"<wp:inline distT=\"0\" distB=\"0\" distL=\"0\" distR=\"0\"><wp:extent cx=\"{cx}\" cy=\"{cy}\"/>" +
                $"<wp:docPr id=\"{newId}\" name=\"Picture {newId}\"/>" +
                "<a:graphic><a:graphicData uri=\"http://schemas.openxmlformats.org/drawingml/2006/picture\"><pic:pic>" +
                $"<pic:nvPicPr><pic:cNvPr id=\"{newId}\" name=\"{name}\"/><pic:cNvPicPr/></pic:nvPicPr>" +
                $"<pic:blipFill><a:blip r:embed=\"{main.GetIdOfPart(part)}\"/><a:stretch><a:fillRect/></a:stretch></pic:blipFill>" +
                $"<pic:spPr><a:xfrm><a:off x=\"0\" y=\"0\"/><a:ext cx=\"{cx}\" cy=\"{cy}\"/></a:xfrm><a:prstGeom prst=\"rect\"><a:avLst/></a:prstGeom></pic:spPr>" +
                "</pic:pic></a:graphicData></a:graphic></wp:inline></w:drawing>");
        }
    }

    public class InlineShapes : IEnumerable<InlineShape>
    {
        private readonly _Document _doc;
        internal InlineShapes(_Document doc) { _doc = doc; }

        /// <summary>The picture is always embedded: LinkToFile and SaveWithDocument are taken as False and True.</summary>
        public InlineShape AddPicture(string FileName, object LinkToFile = null, object SaveWithDocument = null, object Range = null) =>
            new InlineShape(_doc, Pictures.Add(_doc, FileName, Range as Range), null);

        public IEnumerator<InlineShape> GetEnumerator() =>
            Pictures.Find(_doc, false).Select(d => new InlineShape(_doc, Pictures.Id(d), Pictures.Link(_doc, d))).ToList().GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class InlineShape
    {
        private readonly _Document _doc;
        private readonly uint _id;

        internal InlineShape(_Document doc, uint id, LinkFormat link) { _doc = doc; _id = id; LinkFormat = link; }

        public LinkFormat LinkFormat { get; }
        public WdInlineShapeType Type => LinkFormat == null ? WdInlineShapeType.wdInlineShapePicture : WdInlineShapeType.wdInlineShapeLinkedPicture;
        public Range Range => Pictures.RangeOf(_doc, _id);
        /// <summary>
        /// Does nothing in this stub; Word selects the picture.
        /// </summary>
        public void Select() { }
        public void Delete() => Pictures.Delete(_doc, _id);
    }

    public class Shapes : IEnumerable<Shape>
    {
        private readonly _Document _doc;
        internal Shapes(_Document doc) { _doc = doc; }

        /// <summary>The picture is embedded inline beside the anchor at the given size in points; Left and Top are not kept.</summary>
        public Shape AddPicture(string FileName, object LinkToFile = null, object SaveWithDocument = null, object Left = null, object Top = null,
                                object Width = null, object Height = null, object Anchor = null)
        {
            long? Emu(object points) => points == null ? (long?)null : (long)(Convert.ToSingle(points) * 12700);
            var id = Pictures.Add(_doc, FileName, Anchor as Range, Emu(Width), Emu(Height));
            // The new picture is inline, so enumerating Shapes does not list it, because that
            // lists anchored drawings only. In Word the added shape floats and belongs to Shapes.
            return Pictures.Find(_doc, false).Where(d => Pictures.Id(d) == id).Select(d => new Shape(_doc, d, null)).First();
        }

        public IEnumerator<Shape> GetEnumerator() =>
            Pictures.Find(_doc, true).Select(d => new Shape(_doc, d, Pictures.Link(_doc, d))).ToList().GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class Shape
    {
        private readonly _Document _doc;
        private readonly uint _id;

        internal Shape(_Document doc, W.Drawing d, LinkFormat link)
        {
            _doc = doc;
            _id = Pictures.Id(d);
            LinkFormat = link;
            Name = d.Descendants<DW.DocProperties>().First().Name?.Value;
            var extent = d.Descendants<DW.Extent>().FirstOrDefault();
            Width = (extent?.Cx?.Value ?? 0) / 12700f;
            Height = (extent?.Cy?.Value ?? 0) / 12700f;
            Left = float.TryParse(d.Descendants<DW.HorizontalPosition>().FirstOrDefault()?.PositionOffset?.Text, out var x) ? x / 12700f : 0;
            Top = float.TryParse(d.Descendants<DW.VerticalPosition>().FirstOrDefault()?.PositionOffset?.Text, out var y) ? y / 12700f : 0;
        }

        public string Name { get; }
        public LinkFormat LinkFormat { get; }
        public float Left { get; }
        public float Top { get; }
        public float Width { get; }
        public float Height { get; }
        public Range Anchor => Pictures.RangeOf(_doc, _id);
        /// <summary>
        /// Does nothing in this stub; Word selects the shape.
        /// </summary>
        public void Select() { }
        public void Delete() => Pictures.Delete(_doc, _id);
    }
}
