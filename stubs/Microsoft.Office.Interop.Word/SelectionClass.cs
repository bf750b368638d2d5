// Stand-in for Word's selection, hyperlinks, inline shapes and a document's windows (Word interop, not served here):
// the stand-in document holds no formatted body; what is put at its insertion point is recorded in the document: text
// (typed, from text files, line breaks) in its Text, links in its Hyperlinks, pictures in its InlineShapes.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    /// <summary>The document's insertion point, at the end of what it holds.</summary>
    public class SelectionClass : Selection, Range
    {
        private readonly DocumentClass _doc;

        internal SelectionClass(DocumentClass doc) => _doc = doc;

        /// <summary>An insertion point selects no text; text set there is inserted.</summary>
        public string Text
        {
            get => string.Empty;
            set => _doc.Text += value;
        }

        public Range Range => this;
        public InlineShapes InlineShapes => _doc.InlineShapesObject;

        public void InsertFile(string FileName, [Optional] ref object Range, [Optional] ref object ConfirmConversions, [Optional] ref object Link, [Optional] ref object Attachment) =>
            _doc.Text += File.ReadAllText(FileName);

        /// <summary>The insertion point is already collapsed.</summary>
        public void Collapse([Optional] ref object Direction)
        {
        }

        /// <summary>A line break (wdLineBreak, 6) is Word's vertical tab; other breaks a page break's form feed.</summary>
        public void InsertBreak([Optional] ref object Type) =>
            _doc.Text += Convert.ToInt32(Type is Missing || Type == null ? 7 : Type) == 6 ? "\v" : "\f";
    }

    public class InlineShapesClass : InlineShapes
    {
        private readonly DocumentClass _doc;
        internal InlineShapesClass(DocumentClass doc) => _doc = doc;
        public List<InlineShapeClass> List { get; } = new List<InlineShapeClass>();

        /// <summary>A picture from a file: a linked one only points to it unless it is also saved with the document.</summary>
        public InlineShape AddPicture(string FileName, [Optional] ref object LinkToFile, [Optional] ref object SaveWithDocument, [Optional] ref object Range)
        {
            var linked = LinkToFile is bool link && link;
            var saved = !linked || SaveWithDocument is bool save && save;
            var shape = new InlineShapeClass(FileName, linked, saved ? File.ReadAllBytes(FileName) : null);
            List.Add(shape);
            _doc.Saved = false;
            return shape;
        }
    }

    public class InlineShapeClass : InlineShape
    {
        internal InlineShapeClass(string fileName, bool linkToFile, byte[] data)
        {
            FileName = fileName;
            LinkToFile = linkToFile;
            Data = data;
        }

        public string FileName { get; }
        public bool LinkToFile { get; }
        /// <summary>The picture held in the document; null for a link only.</summary>
        public byte[] Data { get; }
    }

    public class HyperlinksClass : Hyperlinks, IEnumerable
    {
        private readonly DocumentClass _doc;
        private readonly List<HyperlinkClass> _links = new List<HyperlinkClass>();
        internal HyperlinksClass(DocumentClass doc) => _doc = doc;

        public int Count => _links.Count;
        public Hyperlink this[object Index] => _links[Convert.ToInt32(Index) - 1];

        /// <summary>A link at the anchor (the insertion point), showing its address unless given a text.</summary>
        public Hyperlink Add(object Anchor, [Optional] ref object Address, [Optional] ref object SubAddress, [Optional] ref object ScreenTip, [Optional] ref object TextToDisplay, [Optional] ref object Target)
        {
            var address = Convert.ToString(Address);
            var link = new HyperlinkClass(address, TextToDisplay is string text ? text : address);
            _links.Add(link);
            _doc.Saved = false;
            return link;
        }

        public IEnumerator GetEnumerator() => _links.GetEnumerator();
    }

    public class HyperlinkClass : Hyperlink
    {
        internal HyperlinkClass(string address, string textToDisplay)
        {
            Address = address;
            TextToDisplay = textToDisplay;
        }

        public string Address { get; }
        public string TextToDisplay { get; set; }
    }

    /// <summary>A document's windows (the stand-in shows each document in one), numbered from 1.</summary>
    public class WindowsClass : IEnumerable
    {
        private readonly Window[] _windows;
        internal WindowsClass(params Window[] windows) => _windows = windows;
        public int Count => _windows.Length;
        public Window this[object Index] => _windows[Convert.ToInt32(Index) - 1];
        public IEnumerator GetEnumerator() => _windows.GetEnumerator();
    }
}
