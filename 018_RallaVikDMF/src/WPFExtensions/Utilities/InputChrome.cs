/*
 * Restyles an input control's templated parts from outside the template, through attached
 * properties for corner radius, background, border brush, glyph brush and content padding. Any
 * change to one of them attaches the element's Loaded, SizeChanged and keyboard-focus handlers and
 * runs Apply at once, so the styling is redone whenever the template loads or the size changes.
 * Apply finds the content border, sets its corner, background and brush, and gives matching
 * rounding and fill to inner filled borders. It then recolours the first glyph path and pads the
 * content site and toggle button. While keyboard focus is inside the element, the border brush is
 * cleared so the template's own value shows.
 */
namespace RallaVik.DMF.WPFExtensions.Utilities
{
  using System;
  using System.Windows;
  using System.Windows.Controls;
  using System.Windows.Media;
  using System.Windows.Shapes;

  public static class InputChrome
  {
    /// <summary>
    /// Template part names looked up by name; a template without the border name falls back to the
    /// first border with a non-zero thickness.
    /// </summary>
    private const string ContentBorderName = "PART_ContentBorder";
    private const string ContentSiteName = "PART_ContentSite";
    private const string ToggleButtonName = "PART_ToggleButton";

    /// <summary>
    /// The default of 0 leaves the template's corners alone, because Apply only rounds for values
    /// above zero.
    /// </summary>
    public static readonly DependencyProperty RadiusProperty =
      DependencyProperty.RegisterAttached(
        "Radius",
        typeof(double),
        typeof(InputChrome),
        new PropertyMetadata(0.0, OnChromeChanged));

    /// <summary>
    /// A null brush here, or in the brush properties below, means the template's own brush is kept.
    /// </summary>
    public static readonly DependencyProperty BackgroundProperty =
      DependencyProperty.RegisterAttached(
        "Background",
        typeof(Brush),
        typeof(InputChrome),
        new PropertyMetadata(null, OnChromeChanged));

    public static readonly DependencyProperty BorderBrushProperty =
      DependencyProperty.RegisterAttached(
        "BorderBrush",
        typeof(Brush),
        typeof(InputChrome),
        new PropertyMetadata(null, OnChromeChanged));

    public static readonly DependencyProperty GlyphBrushProperty =
      DependencyProperty.RegisterAttached(
        "GlyphBrush",
        typeof(Brush),
        typeof(InputChrome),
        new PropertyMetadata(null, OnChromeChanged));

    /// <summary>
    /// An all-zero thickness, the default, is treated as unset and nothing is padded.
    /// </summary>
    public static readonly DependencyProperty ContentPaddingProperty =
      DependencyProperty.RegisterAttached(
        "ContentPadding",
        typeof(Thickness),
        typeof(InputChrome),
        new PropertyMetadata(new Thickness(), OnChromeChanged));

    public static double GetRadius(DependencyObject element)
    {
      return (double)element.GetValue(RadiusProperty);
    }

    public static void SetRadius(DependencyObject element, double value)
    {
      element.SetValue(RadiusProperty, value);
    }

    public static Brush GetBackground(DependencyObject element)
    {
      return (Brush)element.GetValue(BackgroundProperty);
    }

    public static void SetBackground(DependencyObject element, Brush value)
    {
      element.SetValue(BackgroundProperty, value);
    }

    public static Brush GetBorderBrush(DependencyObject element)
    {
      return (Brush)element.GetValue(BorderBrushProperty);
    }

    public static void SetBorderBrush(DependencyObject element, Brush value)
    {
      element.SetValue(BorderBrushProperty, value);
    }

    public static Brush GetGlyphBrush(DependencyObject element)
    {
      return (Brush)element.GetValue(GlyphBrushProperty);
    }

    public static void SetGlyphBrush(DependencyObject element, Brush value)
    {
      element.SetValue(GlyphBrushProperty, value);
    }

    public static Thickness GetContentPadding(DependencyObject element)
    {
      return (Thickness)element.GetValue(ContentPaddingProperty);
    }

    public static void SetContentPadding(DependencyObject element, Thickness value)
    {
      element.SetValue(ContentPaddingProperty, value);
    }

    private static void OnChromeChanged(
      DependencyObject d,
      DependencyPropertyChangedEventArgs e)
    {
      FrameworkElement element = d as FrameworkElement;
      if (element == null)
      {
        return;
      }

      // Removing before adding keeps one subscription per handler, even though this callback runs
      // once for every attached property that changes; without it, each event would run Apply
      // several times.
      element.Loaded -= OnLoaded;
      element.SizeChanged -= OnSizeChanged;
      element.IsKeyboardFocusWithinChanged -= OnFocusChanged;
      element.Loaded += OnLoaded;
      element.IsKeyboardFocusWithinChanged += OnFocusChanged;
      element.SizeChanged += OnSizeChanged;

      // Before the template has built its visual tree, no border is found and this call does
      // nothing; the Loaded handler then applies the values.
      Apply(element);
    }

    private static void OnLoaded(object sender, RoutedEventArgs e)
    {
      Apply((FrameworkElement)sender);
    }

    private static void OnSizeChanged(object sender, SizeChangedEventArgs e)
    {
      Apply((FrameworkElement)sender);
    }

    /// <summary>
    /// Gaining focus only clears the border brush; losing focus runs the full Apply again, which
    /// restores the attached border brush.
    /// </summary>
    private static void OnFocusChanged(object sender, DependencyPropertyChangedEventArgs e)
    {
      var element = (FrameworkElement)sender;
      if (!(bool)e.NewValue)
      {
        Apply(element);
        return;
      }

      // While focused, let the template decide the border colour.
      var border = FindBorder(element);
      border?.ClearValue(Border.BorderBrushProperty);
    }

    private static void Apply(FrameworkElement element)
    {
      var control = element as Control;
      if (control != null)
      {
        // Forcing the template makes its parts exist in the visual tree before the first search,
        // even before Loaded.
        control.ApplyTemplate();
      }

      Border border = FindBorder(element);
      if (border == null)
      {
        return;
      }

      var radius = GetRadius(element);
      if (radius > 0)
      {
        border.CornerRadius = new CornerRadius(radius);
      }

      var background = GetBackground(element);
      if (background != null)
      {
        border.Background = background;
      }

      // A background without a radius still restyles inner fills; their corners are only changed
      // when the radius is positive.
      if (radius > 0 || background != null)
      {
        StyleInnerFills(border, radius, background);
      }

      var borderBrush = GetBorderBrush(element);
      if (borderBrush != null)
      {
        border.BorderBrush = borderBrush;
      }

      ApplyGlyphBrush(element, border);
      ApplyContentPadding(element);

      // When the element has an explicit height, let the border stretch to it.
      if (double.IsNaN(element.Height))
      {
        return;
      }

      // A local Height or MinHeight on the border would stop the stretch, so both are reset.
      border.Height = double.NaN;
      border.MinHeight = 0;
      border.VerticalAlignment = VerticalAlignment.Stretch;
    }

    // Filled borders inside the content border that span its inner width
    // get the same rounding and background.
    private static void StyleInnerFills(Border contentBorder, double radius, Brush background)
    {
      // Before the first layout ActualWidth is 0, so nothing could be measured against; the
      // SizeChanged handler calls Apply again once the size is known.
      if (contentBorder.ActualWidth <= 0)
      {
        return;
      }

      // Only the left thickness is used, for both sides. For example, radius 4, left thickness 1
      // and width 100 give inner corners of 3 and a minimum width of 98, so inner borders 98 or
      // wider are matched.
      var inset = contentBorder.BorderThickness.Left;
      var corner = new CornerRadius(Math.Max(radius - inset, 0));
      StyleFillBorders(
        contentBorder,
        contentBorder.ActualWidth - (inset * 2),
        radius > 0,
        corner,
        background);
    }

    private static void StyleFillBorders(
      DependencyObject parent,
      double minimumWidth,
      bool round,
      CornerRadius corner,
      Brush background)
    {
      // Walks every descendant depth-first, including the children of borders it has already
      // restyled. Only borders that already have a background and reach the minimum width are
      // changed, so narrow or unfilled layout borders keep their look.
      int count = VisualTreeHelper.GetChildrenCount(parent);
      for (int i = 0; i < count; i++)
      {
        DependencyObject child = VisualTreeHelper.GetChild(parent, i);
        var border = child as Border;
        if (border != null &&
            border.Background != null &&
            border.ActualWidth >= minimumWidth)
        {
          if (round)
          {
            border.CornerRadius = corner;
          }
          if (background != null)
          {
            border.Background = background;
          }
        }

        StyleFillBorders(child, minimumWidth, round, corner, background);
      }
    }

    /// <summary>
    /// Only the first Path found depth-first under the content border is recoloured.
    /// </summary>
    private static void ApplyGlyphBrush(FrameworkElement element, Border contentBorder)
    {
      Brush brush = GetGlyphBrush(element);
      if (brush == null)
      {
        return;
      }

      Path path = FindChild<Path>(contentBorder);
      if (path == null)
      {
        return;
      }

      // Only a stroke or fill that is already set is replaced, so a glyph drawn by stroke alone
      // does not gain a fill.
      if (path.Stroke != null)
      {
        path.Stroke = brush;
      }
      if (path.Fill != null)
      {
        path.Fill = brush;
      }
    }

    private static void ApplyContentPadding(FrameworkElement element)
    {
      Thickness padding = GetContentPadding(element);
      if (padding == default(Thickness))
      {
        return;
      }

      var control = element as Control;
      if (control?.Template == null)
      {
        return;
      }

      // FindName looks in the instance of the template applied to this control; each part is
      // optional and is skipped if absent or of another type.
      var contentSite = control.Template.FindName(ContentSiteName, control) as FrameworkElement;
      if (contentSite != null)
      {
        contentSite.Margin = padding;
      }

      // The toggle button of a combo box template gets the same padding.
      var toggle = control.Template.FindName(ToggleButtonName, control) as Control;
      if (toggle != null)
      {
        toggle.Padding = padding;
      }
    }

    /// <summary>
    /// Pre-order depth-first search below the parent; the parent itself is never tested, and the
    /// first match at any depth wins over later siblings.
    /// </summary>
    private static T FindChild<T>(DependencyObject parent) where T : DependencyObject
    {
      int count = VisualTreeHelper.GetChildrenCount(parent);
      for (int i = 0; i < count; i++)
      {
        DependencyObject child = VisualTreeHelper.GetChild(parent, i);
        var typed = child as T;
        if (typed != null)
        {
          return typed;
        }

        T found = FindChild<T>(child);
        if (found != null)
        {
          return found;
        }
      }

      return null;
    }

    private static Border FindBorder(DependencyObject parent)
    {
      // Prefer the named template border, then the first border that draws a line.
      return FindBorder(parent, IsContentBorder)
        ?? FindBorder(parent, PaintsLine);
    }

    /// <summary>
    /// Same pre-order search as FindChild, but the match is decided by the predicate, so the named
    /// border anywhere in the tree wins over a line-drawing border found earlier.
    /// </summary>
    private static Border FindBorder(DependencyObject parent, Func<Border, bool> match)
    {
      foreach (DependencyObject child in VisualChildren(parent))
      {
        var border = child as Border;
        if (border != null && match(border))
        {
          return border;
        }

        Border found = FindBorder(child, match);
        if (found != null)
        {
          return found;
        }
      }

      return null;
    }

    private static bool IsContentBorder(Border border)
    {
      return string.Equals(border.Name, ContentBorderName, StringComparison.Ordinal);
    }

    private static bool PaintsLine(Border border)
    {
      // Any non-zero side counts, so a border with only a bottom line also matches.
      return border.BorderThickness != default(Thickness);
    }

    /// <summary>
    /// Yields each child in index order and reads the child count once, before the first child is
    /// returned.
    /// </summary>
    private static System.Collections.Generic.IEnumerable<DependencyObject> VisualChildren(
      DependencyObject parent)
    {
      int count = VisualTreeHelper.GetChildrenCount(parent);
      for (int i = 0; i < count; i++)
      {
        yield return VisualTreeHelper.GetChild(parent, i);
      }
    }
  }
}
