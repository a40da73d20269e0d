using System;
using System.Windows.Forms;

namespace RPAStarter
{
    static class Program
    {
        /// <summary>
        /// Creates the starter form, which reads its own command line (/&lt;session id&gt;
        /// [/STARTLOG /&lt;log folder&gt;]), and runs it. A form that closed itself while reading a
        /// bad command line is not run.
        /// </summary>
        [STAThread]
        static void Main()
        {
            frmRPAStarter objForm = new frmRPAStarter();
            if (!objForm.IsDisposed)
            {
                Application.Run(objForm);
            }
        }
    }
}
