namespace _022121_00_R10_00
{
    /// <summary>The working image's defaults for each APM_M2 mode: 0 VM, 1 AM, 2 FM in byte 592.</summary>
    internal static class APM_M2
    {
        public static void APM_M2_GoLoadDefaults() => GoLoadModeDefaults(0, "V  %");

        public static void APM_M2_GoLoadAmDefaults() => GoLoadModeDefaults(1, "I  %");

        public static void APM_M2_GoLoadFmDefaults() => GoLoadModeDefaults(2, null);

        // Units is the 4-character units text of bytes 16 to 19; null keeps the general default.
        private static void GoLoadModeDefaults(byte Mode, string Units)
        {
            Form1 F = My.MyProject.Forms.Form1;
            Functions.GoLoadDefaults();
            F.DevMemImgWorking[592] = Mode;
            if (Units != null)
                for (int i = 0; i < 4; i++)
                    F.DevMemImgWorking[16 + i] = (byte)Units[i];
        }
    }
}
