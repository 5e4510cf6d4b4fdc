/*
 * Gives the running Form1 by casting Functions.FrmMy, and an EditMess that is made on first use
 * and again once the last one is disposed, otherwise reused.
 */
namespace _022121_00_R10_00.My
{
    /// <summary>The program's forms: the running Form1 and its one EditMess.</summary>
    internal static class MyProject
    {
        internal static class Forms
        {
            private static EditMess _EditMess;

            public static Form1 Form1 => (Form1)Functions.FrmMy;

            public static EditMess EditMess
            {
                get
                {
                    if (_EditMess == null || _EditMess.IsDisposed)
                        _EditMess = new EditMess();
                    return _EditMess;
                }
            }
        }
    }
}
