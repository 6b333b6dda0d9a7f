// Stand-in for the host program's patient, guarantor, provider and more-information dialogs (Rallato.PORep.Misc.SelectPatient,
// Rallato.Shared.Forms): plain list dialogs over the host database (the Rallato.Persist stand-in).
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Rallato.Persist;
using Rallato.Persist.Core;
using Rallato.POAssist;
using Rallato.PORep.ViewBasedClasses;
using Rallato.Shared.Forms;

namespace Rallato.Shared.Forms
{
    /// <summary>A list with OK (and Cancel, when picking) buttons; each row carries its record's key.</summary>
    internal class ListDialog : Form
    {
        readonly ListView _list = new ListView { Dock = DockStyle.Fill, View = View.Details, FullRowSelect = true, MultiSelect = false, HideSelection = false };

        internal ListDialog(string title, bool pick, params string[] columns)
        {
            Text = title;
            Size = new Size(520, 300);
            StartPosition = FormStartPosition.CenterScreen;
            foreach (string c in columns) _list.Columns.Add(c, 480 / columns.Length);
            _list.DoubleClick += delegate { if (pick) DialogResult = DialogResult.OK; };
            FlowLayoutPanel buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, Height = 36, FlowDirection = FlowDirection.RightToLeft };
            Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK }, cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
            if (pick) buttons.Controls.Add(cancel);
            buttons.Controls.Add(ok);
            AcceptButton = ok;
            CancelButton = pick ? cancel : ok;
            Controls.Add(_list);
            Controls.Add(buttons);
        }

        internal void Add(object key, params object[] cells)
        {
            _list.Items.Add(new ListViewItem(cells.Select(c => Convert.ToString(c)).ToArray()) { Tag = key });
        }

        /// <summary>Shows the rows with the one keyed current selected; the chosen row's key on OK, else null.</summary>
        internal object Pick(object current)
        {
            foreach (ListViewItem i in _list.Items)
                if (Equals(i.Tag, current)) { i.Selected = true; i.EnsureVisible(); }
            return ShowDialog() == DialogResult.OK && _list.SelectedItems.Count > 0 ? _list.SelectedItems[0].Tag : null;
        }

        internal static string FullName(v_Patient p) { return p.Last_name + ", " + p.First_name; }
        internal static EntityCollection<T> All<T>() { return new Manager().CreateConnection().GetEntities<T>(); }
    }

    public class SelectProviderForm
    {
        public enum EProvSelectResult { Success, Cancel }

        public static EProvSelectResult Launch(ref Provider pr)
        {
            using (ListDialog dlg = new ListDialog("Select Provider", true, "Provider", "Name"))
            {
                foreach (v_Provider p in ListDialog.All<v_Provider>().Where(p => !p.Inactive))
                    dlg.Add(p.Provider_id, p.Provider_id, p.Last_name + ", " + p.First_name);
                object id = dlg.Pick(pr == null ? null : pr.ProviderId);
                if (id == null) return EProvSelectResult.Cancel;
                pr = new Provider((string)id);
                return EProvSelectResult.Success;
            }
        }
    }

    public class MoreInformationForm
    {
        public static void Launch(Rallato.PORep.Misc.SelectPatient.SelectPatientRecord spr)
        {
            v_Patient p = spr.Record;
            using (ListDialog dlg = new ListDialog("More Information - " + ListDialog.FullName(p), false, "Item", "Value"))
            {
                dlg.Add(null, "Name", ListDialog.FullName(p) + (string.IsNullOrEmpty(p.Preferred_name) ? "" : " (" + p.Preferred_name + ")"));
                dlg.Add(null, "Chart", p.Chart_num);
                dlg.Add(null, "Birth date", p.Birth_date.ToShortDateString());
                dlg.Add(null, "Address", p.Address_line1 + ", " + p.City + ", " + p.State + " " + p.Zipcode);
                dlg.Add(null, "Home phone", p.Home_phone);
                dlg.Add(null, "Email", p.Email);
                dlg.Add(null, "Primary provider", p.Pri_provider_first_name + " " + p.Pri_provider_last_name);
                dlg.Add(null, "Note", p.Note);
                dlg.ShowDialog();
            }
        }
    }
}

namespace Rallato.PORep.Misc.SelectPatient
{
    public class SelectPatientForm
    {
        public enum ReturnValueEnum { OK, Error }

        /// <summary>
        /// Lets the user pick a patient whose name holds searchText, starting at pat; aborted tells that the user
        /// cancelled. Error when the patients can't be read.
        /// </summary>
        public static ReturnValueEnum Launch(ref Patient pat, ref bool aborted, string searchText)
        {
            using (ListDialog dlg = new ListDialog("Select Patient", true, "Name", "Chart", "Birth date"))
            {
                try
                {
                    foreach (v_Patient p in ListDialog.All<v_Patient>().Where(p => ListDialog.FullName(p).IndexOf(searchText ?? "", StringComparison.OrdinalIgnoreCase) >= 0))
                        dlg.Add(p.Patient_id, ListDialog.FullName(p), p.Chart_num, p.Birth_date.ToShortDateString());
                }
                catch (Exception)
                {
                    return ReturnValueEnum.Error;
                }
                object id = dlg.Pick(pat == null ? 0 : pat.PatientId);
                aborted = id == null;
                if (!aborted) pat = new Patient((int)id);
                return ReturnValueEnum.OK;
            }
        }
    }

    public class SelectGuarantor
    {
        /// <summary>Lets the user pick a guarantor (a patient who is his own guarantor); guarId is kept on cancel.</summary>
        public static void Launch(ref int guarId)
        {
            using (ListDialog dlg = new ListDialog("Select Guarantor", true, "Guarantor", "Chart"))
            {
                foreach (v_Patient p in ListDialog.All<v_Patient>().Where(p => p.Guar_id == p.Patient_id))
                    dlg.Add(p.Patient_id, ListDialog.FullName(p), p.Chart_num);
                object id = dlg.Pick(guarId);
                if (id != null) guarId = (int)id;
            }
        }
    }
}
