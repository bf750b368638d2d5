using System;
using System.Collections;
using System.Linq;
using System.Windows.Forms;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// A DataGridView column whose cells hold a list of names (joined by "; ") chosen from DataSource
    /// in a drop-down of check boxes. DisplayMember names the property shown (default "Name").
    /// </summary>
    public class DataGridViewCheckBoxComboBoxColumn : DataGridViewColumn
    {
        public const string Separator = "; ";

        public DataGridViewCheckBoxComboBoxColumn()
            : base(new DataGridViewCheckBoxComboBoxCell())
        {
        }

        public object DataSource { get; set; }

        public string DisplayMember { get; set; } = "Name";

        public override object Clone()
        {
            var column = (DataGridViewCheckBoxComboBoxColumn)base.Clone();
            column.DataSource = DataSource;
            column.DisplayMember = DisplayMember;
            return column;
        }
    }

    public class DataGridViewCheckBoxComboBoxCell : DataGridViewTextBoxCell
    {
        public override Type EditType => typeof(CheckBoxComboBox);

        public override Type ValueType => typeof(string);

        public override void InitializeEditingControl(int rowIndex, object initialFormattedValue, DataGridViewCellStyle dataGridViewCellStyle)
        {
            base.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle);
            if (!(DataGridView.EditingControl is CheckBoxComboBox control) || !(OwningColumn is DataGridViewCheckBoxComboBoxColumn column)) return;

            var names = (column.DataSource as IEnumerable)?.Cast<object>()
                .Select(item => item?.GetType().GetProperty(column.DisplayMember)?.GetValue(item)?.ToString() ?? item?.ToString())
                .ToArray() ?? new string[0];
            control.SetChoices(names, Convert.ToString(initialFormattedValue));
        }
    }

    /// <summary>
    /// The editing control of a check-box combo cell: a drop-down list of check boxes; its text is
    /// the checked names joined by "; ".
    /// </summary>
    public class CheckBoxComboBox : ComboBox, IDataGridViewEditingControl
    {
        private readonly CheckedListBox _list = new CheckedListBox { CheckOnClick = true, BorderStyle = BorderStyle.None };
        private readonly ToolStripDropDown _dropDown = new ToolStripDropDown { Padding = Padding.Empty };

        public CheckBoxComboBox()
        {
            DropDownStyle = ComboBoxStyle.DropDownList;
            DropDownHeight = 1;
            _dropDown.Items.Add(new ToolStripControlHost(_list) { Padding = Padding.Empty, AutoSize = false });
            _list.ItemCheck += (s, e) => BeginInvoke(new Action(UpdateText));
        }

        public void SetChoices(string[] names, string checkedNames)
        {
            var chosen = (checkedNames ?? string.Empty).Split(new[] { DataGridViewCheckBoxComboBoxColumn.Separator.Trim() }, StringSplitOptions.RemoveEmptyEntries)
                .Select(n => n.Trim()).ToList();
            _list.Items.Clear();
            foreach (var name in names) _list.Items.Add(name, chosen.Contains(name));
            UpdateText();
        }

        /// <summary>Opens the list of check boxes under the control.</summary>
        public void ShowDropDown()
        {
            var host = (ToolStripControlHost)_dropDown.Items[0];
            host.Size = _list.Size = new System.Drawing.Size(Math.Max(Width, 120), Math.Min(_list.Items.Count, 10) * _list.ItemHeight + 6);
            _dropDown.Show(this, 0, Height);
        }

        protected override void OnDropDown(EventArgs e)
        {
            base.OnDropDown(e);
            BeginInvoke(new Action(() =>
            {
                DroppedDown = false;
                ShowDropDown();
            }));
        }

        private void UpdateText()
        {
            var text = string.Join(DataGridViewCheckBoxComboBoxColumn.Separator, _list.CheckedItems.Cast<string>());
            Items.Clear();
            Items.Add(text);
            SelectedIndex = 0;
            EditingControlValueChanged = true;
            EditingControlDataGridView?.NotifyCurrentCellDirty(true);
        }

        public DataGridView EditingControlDataGridView { get; set; }

        public object EditingControlFormattedValue
        {
            get => Text;
            set => SetChoices(_list.Items.Cast<string>().ToArray(), Convert.ToString(value));
        }

        public int EditingControlRowIndex { get; set; }

        public bool EditingControlValueChanged { get; set; }

        public Cursor EditingPanelCursor => Cursors.Default;

        public bool RepositionEditingControlOnValueChange => false;

        public void ApplyCellStyleToEditingControl(DataGridViewCellStyle dataGridViewCellStyle) => Font = dataGridViewCellStyle.Font;

        public bool EditingControlWantsInputKey(Keys keyData, bool dataGridViewWantsInputKey) =>
            (keyData & Keys.KeyCode) == Keys.Down || (keyData & Keys.KeyCode) == Keys.Space || !dataGridViewWantsInputKey;

        public object GetEditingControlFormattedValue(DataGridViewDataErrorContexts context) => Text;

        public void PrepareEditingControlForEdit(bool selectAll)
        {
        }
    }
}
