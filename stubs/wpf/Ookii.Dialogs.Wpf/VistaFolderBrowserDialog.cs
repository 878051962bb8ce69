// Stand-in for Ookii.Dialogs.Wpf (VistaFolderBrowserDialog): compile-level replacement, called members only.
// Shows the framework's own folder dialog (System.Windows.Forms.FolderBrowserDialog).
namespace Ookii.Dialogs.Wpf
{
    public class VistaFolderBrowserDialog
    {
        /// <summary>The chosen folder; also the folder the dialog starts in.</summary>
        public string SelectedPath { get; set; } = "";

        /// <summary>True when a folder was chosen.</summary>
        public bool? ShowDialog()
        {
            using (var dialog = new System.Windows.Forms.FolderBrowserDialog { SelectedPath = SelectedPath ?? "" })
            {
                if (dialog.ShowDialog() != System.Windows.Forms.DialogResult.OK) return false;
                SelectedPath = dialog.SelectedPath;
                return true;
            }
        }
    }
}
