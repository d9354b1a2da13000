/*
 * Holds the settings hooks for one electrical stimulation experiment. OnLoad locks the settings
 * form to a single device option and fixed offsets; OnSet copies experiment constants into Config
 * and rebuilds the result list columns when the experiment type differs from the last OnSet;
 * OnExpTypeChange resets timing defaults. Each step writes an INISettings global and the matching
 * form control, so the two agree.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
namespace ExpSuite
{
	[StandardModule]
	internal sealed class EventsSettings
	{
		/// <summary>
		/// Experiment type seen by the last OnSet; it starts at zero, so the first OnSet reaches
		/// the switch whenever glExpType is nonzero.
		/// </summary>
		private static int lExpType;
		public static void OnLoad()
		{
			INISettings.gStimOutput = STIM.GENMODE.genElectricalRIB2;
			// Only device option 3 stays visible and selected, matching the gStimOutput mode set
			// above, so no other output can be picked.
			ExpSuite.My.MyProject.Forms.frmSettings._optDeviceType_3.Select();
			ExpSuite.My.MyProject.Forms.frmSettings._optDeviceType_0.Hide();
			ExpSuite.My.MyProject.Forms.frmSettings._optDeviceType_1.Hide();
			ExpSuite.My.MyProject.Forms.frmSettings._optDeviceType_2.Hide();
			ExpSuite.My.MyProject.Forms.frmSettings._optDeviceType_4.Hide();
			ExpSuite.My.MyProject.Forms.frmSettings._optDeviceType_5.Hide();
			ExpSuite.My.MyProject.Forms.frmSettings._optDeviceType_6.Hide();

			// Non-short-circuit & evaluates both flags; the experiment type is locked only when
			// both sides are connected.
			if (FWintern.gblnConnectLeft & FWintern.gblnConnectRight)
			{
				ExpSuite.My.MyProject.Forms.frmSettings.cmbExpType.Enabled = false;
			}

			// Both offsets are fixed at 58 and their text boxes disabled; the right offset copies
			// the left so they stay equal.
			INISettings.glOffsetL = 58;
			ExpSuite.My.MyProject.Forms.frmSettings.txtOffsetL.Text = "58";
			ExpSuite.My.MyProject.Forms.frmSettings.txtOffsetL.Enabled = false;
			INISettings.glOffsetR = INISettings.glOffsetL;
			ExpSuite.My.MyProject.Forms.frmSettings.txtOffsetR.Text = "58";
			ExpSuite.My.MyProject.Forms.frmSettings.txtOffsetR.Enabled = false;

			ExpSuite.My.MyProject.Forms.frmSettings.lblStimOffsetU.Text = "µs <-> 35 tu (default)   -   changes with fitting file [2 · Phase Duration + 3 (tu)]";
		}

		public static void OnSet()
		{

			//' Load EAR, START, etc.
			Config.gEar = INISettings.gconstExp[0].varValue;
			// Conversion.Val returns 0 for text without a leading number, so an empty entry gives
			// 0; Math.Round uses banker's rounding, so 2.5 becomes 2. Entries 1 and 4 are not read
			// here.
			Config.gLvlStart = (int)(Math.Round(Conversion.Val(INISettings.gconstExp[2].varValue)));

			Config.gLvlRove = (int)(Math.Round(Conversion.Val(INISettings.gconstExp[3].varValue)));

			Config.gXp = (double)Conversion.Val(INISettings.gconstExp[5].varValue);

			Config.gStepPh1 = (double)Conversion.Val(INISettings.gconstExp[6].varValue);

			Config.gStepPh2 = (double)Conversion.Val(INISettings.gconstExp[7].varValue);

			Config.gNTurnPh1 = (int)(Math.Round(Conversion.Val(INISettings.gconstExp[8].varValue)));

			Config.gNTurnPh2 = (int)(Math.Round(Conversion.Val(INISettings.gconstExp[9].varValue)));

			Config.gNInterleaved = (int)(Math.Round(Conversion.Val(INISettings.gconstExp[10].varValue)));
			// The columns are rebuilt only on a type change, so calling OnSet again with the same
			// type leaves the list layout alone.
			if (lExpType != INISettings.glExpType)
			{
				//'' Setze Parameter automatisch
				switch (INISettings.glExpType)
				{
					case (int)INISettings.enmExperiment.EXP_TWO_PH:
						{
							//' Füge Spalten ein
							clsItemList ii = FWintern.ItemList;
							ii.Reset();
							ii.AddCol("Index", clsItemList.ItemListFlags.ifIndex, "", 0.0, 0.0);
							ii.AddCol("Ear", clsItemList.ItemListFlags.ifNonZero, "L;R", 0.0, 0.0);
							ii.AddCol("El. #", ((clsItemList.ItemListFlags.ifListEditable | clsItemList.ItemListFlags.ifButtons) | clsItemList.ItemListFlags.ifFullRange | clsItemList.ItemListFlags.ifPosition | clsItemList.ItemListFlags.ifChanges), "", 1.0, 12.0);
							ii.AddCol("Amps [cu]", ((clsItemList.ItemListFlags.ifListEditable | clsItemList.ItemListFlags.ifButtons) | clsItemList.ItemListFlags.ifComputed | clsItemList.ItemListFlags.ifFullRange | clsItemList.ItemListFlags.ifPosition | clsItemList.ItemListFlags.ifChanges), "cu", 0.0, 127.0);
							// The upper bound is the interval count for this type minus one, so a
							// three-interval task allows values 0 to 2.
							ii.AddCol("Signal Intervals", ((clsItemList.ItemListFlags.ifListEditable | clsItemList.ItemListFlags.ifButtons) | clsItemList.ItemListFlags.ifComputed | clsItemList.ItemListFlags.ifFullRange | clsItemList.ItemListFlags.ifPosition | clsItemList.ItemListFlags.ifChanges), "", 0.0, (int)(FWintern.glExpIFC[INISettings.glExpType] - 1));
							ii.AddCol("Responses", ((clsItemList.ItemListFlags.ifListEditable | clsItemList.ItemListFlags.ifButtons) | clsItemList.ItemListFlags.ifComputed | clsItemList.ItemListFlags.ifFullRange | clsItemList.ItemListFlags.ifPosition | clsItemList.ItemListFlags.ifChanges), "", 0.0, (int)(FWintern.glExpIFC[INISettings.glExpType] - 1));
							ii.AddCol("Correct", (clsItemList.ItemListFlags.ifComputed | clsItemList.ItemListFlags.ifCorrectOK), "0;1", 0.0, 0.0);
							ii.AddCol("Turnarounds [cu]", ((clsItemList.ItemListFlags.ifListEditable | clsItemList.ItemListFlags.ifButtons) | clsItemList.ItemListFlags.ifComputed | clsItemList.ItemListFlags.ifFullRange | clsItemList.ItemListFlags.ifPosition | clsItemList.ItemListFlags.ifChanges), "cu", 0.0, 127.0);
							ii.AddCol("Mean [cu]", clsItemList.ItemListFlags.ifNumeric, "cu", 0.0, 0.0);
							ii.AddCol("SD [cu]", clsItemList.ItemListFlags.ifNumeric, "cu", 0.0, 0.0);
							ii.AddCol("Description", clsItemList.ItemListFlags.ifString, "", 0.0, 0.0);
							ii.SetOptimalColWidth();
							ii = null;
							// Füge Nachbearbeitung der Liste zu
							ExpSuite.My.MyProject.Forms.frmMain.SetResultList("Compute/Edit Average Results;Plot Staircase [Sel. Item(s)]");
							break;
						}
					// Other experiment types leave the item list as it was.
					default:

						break;
				}
			}

			// Stored after the switch so that the next OnSet compares against the type just
			// handled.
			lExpType = INISettings.glExpType;
		}

		public static void OnExpTypeChange(int lOld, int lNew)
		{
			// Re-selecting the same type returns early and keeps any timing values the user has
			// edited.
			if (lOld == lNew)
			{
				return;
			}

			INISettings.gStimOutput = STIM.GENMODE.genElectricalRIB2;

			INISettings.glPreStimBreak = 200;
			// Each global is set before its text box, so the form shows exactly the value just
			// stored.
			ExpSuite.My.MyProject.Forms.frmSettings.txtPreStimBreak.Text = Proc.TStr(INISettings.glPreStimBreak);
			INISettings.glPreStimVisu = 100;
			ExpSuite.My.MyProject.Forms.frmSettings.txtPreStimVisu.Text = Proc.TStr(INISettings.glPreStimVisu);

			INISettings.glInterStimBreak = 300;
			ExpSuite.My.MyProject.Forms.frmSettings.txtInterStimBreak.Text = Proc.TStr(INISettings.glInterStimBreak);
			INISettings.glPostStimVisu = 100;
			ExpSuite.My.MyProject.Forms.frmSettings.txtPostStimVisu.Text = Proc.TStr(INISettings.glPostStimVisu);

			INISettings.glRepetition = 4;
			ExpSuite.My.MyProject.Forms.frmSettings.txtRepetition.Text = Proc.TStr(INISettings.glRepetition);
		}
	}
}
