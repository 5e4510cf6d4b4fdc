using System;

namespace _022121_00_R10_00
{
    internal static class GALLENEX_M2
    {
        /// <summary>
        /// Fills DevCalImage[0..251] from the calibration boxes: TB_Cal_n's value as a 4-byte
        /// float at 4 * n, in the byte order Functions' Convert_Double_To_Array writes.
        /// </summary>
        public static void GALLENEX_M2_Save_Cal()
        {
            Form1 F = My.MyProject.Forms.Form1;
            Array.Clear(F.DevCalImage, 0, 252);
            for (int n = 0; n < 63; n++)
            {
                var Box = F.Controls.Find("TB_Cal_" + n, true);
                if (Box.Length > 0)
                    BitConverter.GetBytes((float)Functions.CDbl_Chk(Box[0].Text)).CopyTo(F.DevCalImage, 4 * n);
            }
        }
    }
}
