/*
 * Builds the flashing tool's main form without showing it and names its controls from the form's
 * fields and properties. It then runs three private setup methods by reflection, walks the control
 * tree depth-first and writes one JSON record per control. Missing assemblies are loaded from a
 * build folder. The shared names dictionary keeps each control's name stable across the walk. The
 * seq counter numbers unnamed controls in the order they are first met.
 */
using System;
using System.IO;
using System.Reflection;
using System.Linq;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Drawing;
using Newtonsoft.Json;

class LayoutSnapshot
{
    static BindingFlags flags = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic;
    static Dictionary<object, string> names = new Dictionary<object, string>();
    static int seq;

    [STAThread]
    static void Main()
    {
        // Missing assemblies are looked up in build/ under the working directory: the tool itself
        // as an .exe, anything else as a .dll. Returning null lets the load fail as usual.
        AppDomain.CurrentDomain.AssemblyResolve += (o, e) =>
        {
            string n = new AssemblyName(e.Name).Name;
            string p = Path.GetFullPath("build/" + n + (n == "485_BurningTool" ? ".exe" : ".dll"));
            return File.Exists(p) ? Assembly.LoadFrom(p) : null;
        };
        // Any exception prints its message and sets exit code 1.
        try { Run(); }
        catch (Exception ex) { Console.WriteLine(ex.Message); Environment.ExitCode = 1; }
    }

    static string Name(Control c)
    {
        if (names.ContainsKey(c)) return names[c];
        // Splitter panels take their container's name plus .Panel1 or .Panel2, so they are neither
        // cached nor counted in seq.
        if (c is SplitterPanel)
        {
            SplitContainer p = (SplitContainer)c.Parent;
            return Name(p) + (p.Panel1 == c ? ".Panel1" : ".Panel2");
        }
        // A control with no name gets a generated one: if the third unnamed control met is a
        // Label, it becomes LayoutLabel3.
        string n = string.IsNullOrEmpty(c.Name) ? "Layout" + c.GetType().Name + (++seq) : c.Name;
        names[c] = n;
        return n;
    }

    /// <summary>
    /// Structs become arrays, fonts become name, size and style flags, enums become integers and
    /// colors become ARGB, so values compare as plain JSON. Anything else passes through unchanged.
    /// </summary>
    static object Val(object v)
    {
        if (v is Size) { Size s = (Size)v; return new[] { s.Width, s.Height }; }
        if (v is Point) { Point p = (Point)v; return new[] { p.X, p.Y }; }
        if (v is Padding) { Padding p = (Padding)v; return new[] { p.Left, p.Top, p.Right, p.Bottom }; }
        if (v is Font) { Font f = (Font)v; return new object[] { f.Name, f.Size, (int)f.Style }; }
        if (v is Enum) return Convert.ToInt32(v);
        if (v is Color) return ((Color)v).ToArgb();
        return v;
    }

    static void Run()
    {
        var f = new _485_BurningTool.Form1();
        // The form itself gets the empty name.
        names[f] = "";
        foreach (FieldInfo fi in typeof(_485_BurningTool.Form1).GetFields(flags))
        {
            object v = fi.GetValue(f);
            // Field names come first, with leading underscores trimmed, so _okButton becomes
            // okButton. Properties only fill names not yet taken, and getters that throw are
            // skipped.
            if (v is Control) names[v] = fi.Name.TrimStart('_');
        }
        foreach (PropertyInfo pi in typeof(_485_BurningTool.Form1).GetProperties(flags))
            if (typeof(Control).IsAssignableFrom(pi.PropertyType) && pi.GetIndexParameters().Length == 0)
                try { object v = pi.GetValue(f, null); if (v != null && !names.ContainsKey(v)) names[v] = pi.Name; } catch { }
        // The setup methods run after naming, so the controls they create or rearrange are seen by
        // the walk.
        foreach (string m in new[] { "ConfigureDeviceTable", "ConfigureActionLayout", "ConfigureResizeBehavior" })
            typeof(_485_BurningTool.Form1).GetMethod(m, flags).Invoke(f, null);

        var rows = new List<object>();
        Action<Control> walk = null;
        walk = c =>
        {
            var props = new Dictionary<string, object>();
            foreach (string n in new[] { "Text", "Size", "Location", "Dock", "Anchor", "AutoSize", "AutoSizeMode", "Margin", "Padding", "Font", "MinimumSize", "MaximumSize", "Visible", "Enabled", "ReadOnly", "Multiline", "AcceptsReturn", "WordWrap", "ScrollBars", "AccessibleName", "ThreeState", "AutoCheck", "CheckAlign", "TabStop", "DropDownStyle", "MaxLength", "ColumnCount", "RowCount", "Orientation", "FixedPanel", "SplitterWidth", "IsSplitterFixed", "Panel1MinSize", "Panel2MinSize", "SplitterDistance", "AutoScroll", "SizingGrip" })
            {
                // A property that hides its base's (TabControl.Padding) resolves to the most
                // derived declaration, which GetProperties lists first.
                PropertyInfo p = c.GetType().GetProperties().FirstOrDefault(x => x.Name == n);
                // Only properties that exist on the control's type and are writable get recorded,
                // so each record holds just the ones that apply.
                if (p != null && p.CanWrite) props[n] = Val(p.GetValue(c, null));
            }
            var t = c as TableLayoutPanel;
            var cb = c as ComboBox;
            rows.Add(new
            {
                name = Name(c),
                type = c.GetType().FullName,
                props = props,
                children = c.Controls.Cast<Control>().Select(Name).ToArray(),
                columns = t == null ? null : t.ColumnStyles.Cast<ColumnStyle>().Select(x => new object[] { (int)x.SizeType, x.Width }).ToArray(),
                rows = t == null ? null : t.RowStyles.Cast<RowStyle>().Select(x => new object[] { (int)x.SizeType, x.Height }).ToArray(),
                cells = t == null ? null : t.Controls.Cast<Control>().Select(x => new object[] { Name(x), t.GetColumn(x), t.GetRow(x), t.GetColumnSpan(x), t.GetRowSpan(x) }).ToArray(),
                items = cb == null ? null : cb.Items.Cast<object>().Select(x => x.ToString()).ToArray()
            });
            // Children of a DataGridView are listed by name but not walked.
            foreach (Control ch in c.Controls) if (!(c is DataGridView)) walk(ch);
        };
        walk(f);
        // The path is relative to the working directory. The printed number is the count of
        // records written.
        File.WriteAllText("obj/layout-snapshot.json", JsonConvert.SerializeObject(rows, Formatting.Indented));
        Console.WriteLine(rows.Count);
        f.Dispose();
    }
}
