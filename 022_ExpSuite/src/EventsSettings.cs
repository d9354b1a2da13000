/*
 * Applies the settings of one electrical experiment type. OnLoad fixes the output mode, leaves one
 * device option visible, and locks both stimulus offsets at 58. OnSet copies the constant and
 * variable experiment parameters from INISettings into Config. When the experiment type differs
 * from the one seen at the previous OnSet, it also rebuilds the item-list columns, tracked through
 * the static lExpType. OnExpTypeChange restores the timing defaults and writes each one into its
 * settings text box, but only when the type really changes.
 */
namespace ExpSuite
{
    using Microsoft.VisualBasic;
    using Microsoft.VisualBasic.CompilerServices;
    using System;

    [StandardModule]
    internal sealed class EventsSettings
    {
        /// <summary>
        /// Experiment type seen by the last OnSet call. As a static int it starts at 0, so a first
        /// OnSet with type 0 finds no change and skips the column rebuild.
        /// </summary>
        private static int lExpType;

        /// <summary>
        /// Runs when the settings form loads. It selects device option 3 and hides options 0 to 2
        /// and 4 to 6, so option 3 is the only one left to pick.
        /// </summary>
        public static void OnLoad()
        {
            INISettings.gStimOutput = STIM.GENMODE.genElectricalRIB2;
            ExpSuite.My.MyProject.Forms.frmSettings._optDeviceType_3.Select();
            ExpSuite.My.MyProject.Forms.frmSettings._optDeviceType_0.Hide();
            ExpSuite.My.MyProject.Forms.frmSettings._optDeviceType_1.Hide();
            ExpSuite.My.MyProject.Forms.frmSettings._optDeviceType_2.Hide();
            ExpSuite.My.MyProject.Forms.frmSettings._optDeviceType_4.Hide();
            ExpSuite.My.MyProject.Forms.frmSettings._optDeviceType_5.Hide();
            ExpSuite.My.MyProject.Forms.frmSettings._optDeviceType_6.Hide();
            // Both flags are evaluated, and the experiment-type box is disabled only when left and
            // right are both connected.
            if (FWintern.gblnConnectLeft & FWintern.gblnConnectRight)
            {
                ExpSuite.My.MyProject.Forms.frmSettings.cmbExpType.Enabled = false;
            }
            // 0x3a is 58, the same number the text boxes show. The right offset is then copied
            // from the left, so the two stay equal.
            INISettings.glOffsetL = 0x3a;
            ExpSuite.My.MyProject.Forms.frmSettings.txtOffsetL.Text = "58";
            ExpSuite.My.MyProject.Forms.frmSettings.txtOffsetL.Enabled = false;
            INISettings.glOffsetR = INISettings.glOffsetL;
            ExpSuite.My.MyProject.Forms.frmSettings.txtOffsetR.Text = "58";
            ExpSuite.My.MyProject.Forms.frmSettings.txtOffsetR.Enabled = false;
            ExpSuite.My.MyProject.Forms.frmSettings.lblStimOffsetU.Text = "µs <-> 35 tu (default)   -   changes with fitting file [2 · Phase Duration + 3 (tu)]";
        }

        public static void OnSet()
        {
            // Binary, case-sensitive comparison: only "L" gives false and only "R" gives true. Any
            // other value, such as "l", leaves Config.gEar as it was.
            if (Operators.CompareString(INISettings.gconstExp[0].varValue, "L", false) == 0)
            {
                Config.gEar = false;
            }
            else if (Operators.CompareString(INISettings.gconstExp[0].varValue, "R", false) == 0)
            {
                Config.gEar = true;
            }
            // Conversion.Val reads the leading number and returns 0 if there is none, so "12abc"
            // gives 12. Math.Round uses banker's rounding, so 2.5 becomes 2. Constant entries 2, 7
            // and 11 are not read in this method.
            Config.gEl = Convert.ToInt32(Math.Round((double) Conversion.Val(INISettings.gconstExp[1].varValue)));
            Config.gMaskPulseRate = Convert.ToInt32(Math.Round((double) Conversion.Val(INISettings.gconstExp[3].varValue)));
            Config.gMaskNomDur = Convert.ToInt32(Math.Round((double) Conversion.Val(INISettings.gconstExp[4].varValue)));
            Config.gMaskTHR = Convert.ToInt32(Math.Round((double) Conversion.Val(INISettings.gconstExp[5].varValue)));
            Config.gMaskMCL = Convert.ToInt32(Math.Round((double) Conversion.Val(INISettings.gconstExp[6].varValue)));
            Config.gTarPulseN = Convert.ToInt32(Math.Round((double) Conversion.Val(INISettings.gconstExp[8].varValue)));
            Config.gTarLvlStart = Convert.ToInt32(Math.Round((double) Conversion.Val(INISettings.gconstExp[9].varValue)));
            Config.gTarLvlRove = Convert.ToInt32(Math.Round((double) Conversion.Val(INISettings.gconstExp[10].varValue)));
            // Unlike its neighbours, this value is kept as a double without rounding.
            Config.gXp = Conversion.Val(INISettings.gconstExp[12].varValue);
            Config.gStepPh1 = Convert.ToInt32(Math.Round((double) Conversion.Val(INISettings.gconstExp[13].varValue)));
            Config.gStepPh2 = Convert.ToInt32(Math.Round((double) Conversion.Val(INISettings.gconstExp[14].varValue)));
            Config.gNTurnPh1 = Convert.ToInt32(Math.Round((double) Conversion.Val(INISettings.gconstExp[15].varValue)));
            Config.gNTurnPh2 = Convert.ToInt32(Math.Round((double) Conversion.Val(INISettings.gconstExp[0x10].varValue)));
            Config.gNInterleaved = Convert.ToInt32(Math.Round((double) Conversion.Val(INISettings.gconstExp[0x11].varValue)));
            // The seven variable parameters map in index order, 0 to 6, onto the masker-electrode,
            // forward-masker and backward-masker arrays.
            Config.gMaskEl = Proc.CopyArray(INISettings.gvarExp[0].varValue);
            Config.gFMDur = Proc.CopyArray(INISettings.gvarExp[1].varValue);
            Config.gFMLvl = Proc.CopyArray(INISettings.gvarExp[2].varValue);
            Config.gFMT = Proc.CopyArray(INISettings.gvarExp[3].varValue);
            Config.gBMT = Proc.CopyArray(INISettings.gvarExp[4].varValue);
            Config.gBMDur = Proc.CopyArray(INISettings.gvarExp[5].varValue);
            Config.gBMLvl = Proc.CopyArray(INISettings.gvarExp[6].varValue);
            // Columns are rebuilt only when the type has changed since the last call, so repeated
            // OnSet calls leave the list alone.
            if (lExpType != INISettings.glExpType)
            {
                switch (INISettings.glExpType)
                {
                    // Only type 0 defines a column layout. For any other type the list is left
                    // untouched, but lExpType is still updated below.
                    case 0:
                    {
                        clsItemList itemList = FWintern.ItemList;
                        itemList.Reset();
                        itemList.AddCol("Index", clsItemList.ItemListFlags.ifIndex, "", 0.0, 0.0);
                        itemList.AddCol("Masker: El #", (clsItemList.ItemListFlags) 0x613, "", 0.0, 12.0);
                        itemList.AddCol("FM: Dur. [%]", (clsItemList.ItemListFlags) 0x613, "", 0.0, 100.0);
                        itemList.AddCol("FM: Level [% DR]", (clsItemList.ItemListFlags) 0x613, "", 0.0, 100.0);
                        itemList.AddCol("FM: T [us]", (clsItemList.ItemListFlags) 0x613, "", 0.0, 500000.0);
                        itemList.AddCol("BM: T [us]", (clsItemList.ItemListFlags) 0x613, "", 0.0, 500000.0);
                        itemList.AddCol("BM: Dur. [%]", (clsItemList.ItemListFlags) 0x613, "", 0.0, 100.0);
                        itemList.AddCol("BM: Level [% DR]", (clsItemList.ItemListFlags) 0x613, "", 0.0, 100.0);
                        itemList.AddCol("Target: Amps [% DR]", (clsItemList.ItemListFlags) 0x1603, "%", 0.0, 500.0);
                        itemList.AddCol("Target: Amps [cu]", (clsItemList.ItemListFlags) 0x1613, "cu", 0.0, 127.0);
                        // Upper limit is the interval count minus one. For example, 3 intervals
                        // give the range 0 to 2. The checked block throws on overflow.
                        itemList.AddCol("Signal Intervals", (clsItemList.ItemListFlags) 0x1613, "", 0.0, (double) checked(FWintern.glExpIFC[INISettings.glExpType] - 1));
                        itemList.AddCol("Responses", (clsItemList.ItemListFlags) 0x1613, "", 0.0, (double) checked(FWintern.glExpIFC[INISettings.glExpType] - 1));
                        itemList.AddCol("Correct", (clsItemList.ItemListFlags) 0x1020, "0;1", 0.0, 0.0);
                        itemList.AddCol("Turnarounds [cu]", (clsItemList.ItemListFlags) 0x1613, "cu", 0.0, 127.0);
                        itemList.AddCol("Mean [% DR]", clsItemList.ItemListFlags.ifNumeric, "cu", 0.0, 0.0);
                        itemList.AddCol("SD [% DR]", clsItemList.ItemListFlags.ifNumeric, "cu", 0.0, 0.0);
                        itemList.AddCol("Description", clsItemList.ItemListFlags.ifString, "", 0.0, 0.0);
                        // Width fitting runs after every column is added, so it covers the full
                        // layout.
                        itemList.SetOptimalColWidth();
                        // The string holds two result-menu entries separated by a semicolon.
                        ExpSuite.My.MyProject.Forms.frmMain.SetResultList("Compute/Edit Average Results;Plot Staircase [Sel. Item(s)]");
                        break;
                    }
                }
            }
            // Stored after the switch, so the next OnSet compares against this call's type whether
            // or not columns were rebuilt.
            lExpType = INISettings.glExpType;
        }

        /// <summary>
        /// When the type is unchanged, nothing is touched, so any values the user has edited are
        /// kept.
        /// </summary>
        public static void OnExpTypeChange(int lOld, int lNew)
        {
            if (lOld != lNew)
            {
                INISettings.gStimOutput = STIM.GENMODE.genElectricalRIB2;
                INISettings.glPreStimBreak = 200;
                // Each default is written first to INISettings and then shown through Proc.TStr,
                // so the form and the stored setting agree.
                ExpSuite.My.MyProject.Forms.frmSettings.txtPreStimBreak.Text = Proc.TStr((double) INISettings.glPreStimBreak);
                INISettings.glPreStimVisu = 100;
                ExpSuite.My.MyProject.Forms.frmSettings.txtPreStimVisu.Text = Proc.TStr((double) INISettings.glPreStimVisu);
                INISettings.glInterStimBreak = 300;
                ExpSuite.My.MyProject.Forms.frmSettings.txtInterStimBreak.Text = Proc.TStr((double) INISettings.glInterStimBreak);
                INISettings.glPostStimVisu = 100;
                ExpSuite.My.MyProject.Forms.frmSettings.txtPostStimVisu.Text = Proc.TStr((double) INISettings.glPostStimVisu);
                // The repetition default of 4 is mirrored into its text box like the timing values
                // above.
                INISettings.glRepetition = 4;
                ExpSuite.My.MyProject.Forms.frmSettings.txtRepetition.Text = Proc.TStr((double) INISettings.glRepetition);
            }
        }
    }
}
