/*
 * Derived dialogs open centred over their owner unless they reset StartPosition, as frmLogin does.
 */
using System.Windows.Forms;

namespace ValdaLor
{
    /// <summary>
    /// 系統對話框的共同基底
    /// </summary>
    public class baseForm : Form
    {
        public baseForm()
        {
            StartPosition = FormStartPosition.CenterParent;
        }
    }
}
