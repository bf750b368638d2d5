/*
 * Turns a field's display value into lines of normal and bold text runs for a list cell. When the
 * DataContext changes, the display value is split on "<ddd/>" into one Entry per line, and each
 * Entry splits its line on "<c0>" and "</c0>" so that marked text becomes bold runs. AllText joins
 * the plain text of all entries with newlines, and a mouse-up on the control selects the enclosing
 * list view item.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions.Utilities;

namespace RallaVik.DMF.WPFExtensions.CellControls;

/// <summary>
///     Interaction logic for HitHighlightedSummaryControl.xaml
/// </summary>
public partial class HitHighlightedSummaryControl
{
    public HitHighlightedSummaryControl()
    {
        InitializeComponent();
    }

    private FileItemField Field => DataContext as FileItemField;
    private string FieldDisplayValue => Field?.DisplayValue ?? string.Empty;
    public string AllText { get; private set; }
    public ObservableCollection<Entry> Entries { get; } = new();

    /// <summary>
    /// Starts empty, so a first DataContext with an empty or missing value changes nothing, and
    /// rebinding to a field with the same display value keeps the existing Entries.
    /// </summary>
    private string _previousFieldDisplayValue = string.Empty;
    private void SetEntriesFromDataContext()
    {
        var fieldDisplayValue = FieldDisplayValue;
        if (fieldDisplayValue == _previousFieldDisplayValue)
        {
            return;
        }
        _previousFieldDisplayValue = fieldDisplayValue;

        Entries.Clear();
        // Whitespace-only values leave Entries empty and skip the AllText assignment below.
        if (string.IsNullOrWhiteSpace(fieldDisplayValue)) return;

        var lines = fieldDisplayValue.Split(new[] { "<ddd/>" }, StringSplitOptions.RemoveEmptyEntries).ToList();
        // Empty pieces are dropped, so a value made only of markers, such as "<ddd/><ddd/>",
        // yields no lines and is kept whole as one entry instead.
        if (lines.Count <= 0) lines.Add(fieldDisplayValue);
        foreach (var line in lines) Entries.Add(new Entry(line));

        AllText = string.Join(Environment.NewLine, Entries.Select(e => e.AllText));
    }


    protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
    {
        base.OnPropertyChanged(e);

        // Entries are rebuilt only when the DataContext property itself changes, not on any other
        // property change.
        if (e.Property == DataContextProperty) SetEntriesFromDataContext();
    }

    private void Control_OnMouseUp(object sender, MouseButtonEventArgs e)
    {
        // If no ListViewItem ancestor exists, the click selects nothing.
        if (VisualHelper.TryGetParent<System.Windows.Controls.ListViewItem>(this, out var item)) item.IsSelected = true;
    }
}

/// <summary>
/// One line of a hit-highlighted value, split into runs whose font weight marks the highlighted
/// parts.
/// </summary>
public class Entry
{
    /// <summary>
    /// Runs are joined with single spaces, so spaces already at run edges are doubled: runs "abc ",
    /// "hit", " def" give "abc  hit  def".
    /// </summary>
    public string AllText => string.Join(" ", Texts.Select(t => t.Text));
    public ObservableCollection<EntryText> Texts { get; } = new();

    public Entry(string line)
    {
        // Trace for "abc <c0>hit</c0> def": parts are "abc " and "hit</c0> def"; the first becomes
        // a normal run, the second a bold "hit" and a normal " def".
        var parts = line.Split(new[] { "<c0>" }, StringSplitOptions.RemoveEmptyEntries).ToList();
        // Only a line made entirely of "<c0>" markers gets here; it is kept as one normal run.
        if (parts.Count <= 0)
        {
            Texts.Add(new NormalEntryText(line));
            return;
        }

        foreach (var part in parts)
        {
            var lineSplit = part.Split(new[] { "</c0>" }, StringSplitOptions.RemoveEmptyEntries);
            if (lineSplit.Length == 0)
            {
                Texts.Add(new NormalEntryText(part));
                continue;
            }

            // A single piece is bold only when the part closed with "</c0>", as in "hit</c0>";
            // text before the first "<c0>" has no closing marker and stays normal.
            if (lineSplit.Length == 1)
            {
                if (part.EndsWith("</c0>", StringComparison.Ordinal))
                    Texts.Add(new BoldEntryText(lineSplit[0]));
                else
                    Texts.Add(new NormalEntryText(lineSplit[0]));
                continue;
            }

            // With two or more pieces, the first is bold and the rest are rejoined with spaces
            // into one normal run.
            Texts.Add(new BoldEntryText(lineSplit[0]));
            Texts.Add(new NormalEntryText(string.Join(" ", lineSplit, 1, lineSplit.Length - 1)));
        }
    }
}

public abstract class EntryText
{
    public abstract FontWeight Weight { get; }

    public string Text { get; }
    protected EntryText(string text)
    {
        Text = text;
    }
}

public class NormalEntryText : EntryText
{
    public override FontWeight Weight => FontWeights.Normal;

    public NormalEntryText(string text) : base(text)
    {
    }
}

public class BoldEntryText : EntryText
{
    /// <summary>
    /// Highlighted runs use ExtraBold rather than Bold.
    /// </summary>
    public override FontWeight Weight => FontWeights.ExtraBold;

    public BoldEntryText(string text) : base(text)
    {
    }
}
