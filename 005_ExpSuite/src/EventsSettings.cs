/*
 * Experiment-specific hooks for the settings form and configuration. OnLoad fixes the stimulation
 * mode and device choice and locks both stimulation offsets to 55. OnExpTypeChange restores
 * default timing values when the experiment type changes. OnSet copies the experiment's constant
 * and variable parameters from INISettings into Config. It also rebuilds the shared FWintern item
 * list columns and the main form's result list, but only when the experiment type differs from the
 * one seen on its previous call, which lExpType tracks.
 */
namespace ExpSuite
{
	using System;
	using System.ComponentModel;
	using Microsoft.VisualBasic;
	using Microsoft.VisualBasic.CompilerServices;
	using System.Windows.Forms;
	
	[StandardModule]
	sealed class EventsSettings
	{
		
		/// <summary>
		/// Experiment type seen by the last OnSet call; comparing against it keeps OnSet from
		/// calling Reset on the shared item list on every call with an unchanged type.
		/// </summary>
		private static int lExpType;
		public static void OnLoad()
		{
			INISettings.gStimOutput = STIM.GENMODE.genElectricalRIB2;
			My.MyProject.Forms.frmSettings._optDeviceType_3.Select();
			My.MyProject.Forms.frmSettings._optDeviceType_0.Hide();
			My.MyProject.Forms.frmSettings._optDeviceType_1.Hide();
			My.MyProject.Forms.frmSettings._optDeviceType_2.Hide();
			My.MyProject.Forms.frmSettings._optDeviceType_4.Hide();
			My.MyProject.Forms.frmSettings._optDeviceType_5.Hide();
			// With both sides connected, the experiment type combo is disabled so the type cannot
			// be changed from the form.
			if (FWintern.gblnConnectLeft & FWintern.gblnConnectRight)
			{
				My.MyProject.Forms.frmSettings.cmbExpType.Enabled = false;
			}
			INISettings.glOffsetL = 55;
			My.MyProject.Forms.frmSettings.txtOffsetL.Text = "55";
			My.MyProject.Forms.frmSettings.txtOffsetL.Enabled = false;
			// The right offset takes the left value so both sides stay equal at 55, and both text
			// boxes are disabled so the user cannot edit either one.
			INISettings.glOffsetR = INISettings.glOffsetL;
			My.MyProject.Forms.frmSettings.txtOffsetR.Text = "55";
			My.MyProject.Forms.frmSettings.txtOffsetR.Enabled = false;
			My.MyProject.Forms.frmSettings.lblStimOffsetU.Text = "us <-> 33 tu (default)   -   changes with fitting file [2 · Phase Duration + 1 (tu)]";
		}
		
		public static void OnSet()
		{
			// Val reads the leading number of the stored text and gives 0 when there is none.
			// Math.Round uses banker's rounding, so "2.5" becomes 2, and the checked cast throws
			// OverflowException for values outside the int range.
			Config.gPulseRate = checked((int)System.Math.Round(Conversion.Val(INISettings.gconstExp[0].varValue)));
			Config.gMaskDur = checked((int)System.Math.Round(Conversion.Val(INISettings.gconstExp[2].varValue)));
			Config.gTimeDelay = checked((int)System.Math.Round(Conversion.Val(INISettings.gconstExp[3].varValue)));
			Config.gTarDur = checked((int)System.Math.Round(Conversion.Val(INISettings.gconstExp[4].varValue)));
			Config.gMaskStartLevel = checked((int)System.Math.Round(Conversion.Val(INISettings.gconstExp[6].varValue)));
			Config.gTarLevel = checked((int)System.Math.Round(Conversion.Val(INISettings.gconstExp[7].varValue)));
			Config.gTarFittFileL = INISettings.gconstExp[9].varValue;
			Config.gTarFittFileR = INISettings.gconstExp[10].varValue;
			Config.gTarElL = checked((int)System.Math.Round(Conversion.Val(INISettings.gconstExp[11].varValue)));
			Config.gTarElR = checked((int)System.Math.Round(Conversion.Val(INISettings.gconstExp[12].varValue)));
			Config.gNUp = checked((int)System.Math.Round(Conversion.Val(INISettings.gconstExp[14].varValue)));
			Config.gIniStepSize = checked((int)System.Math.Round(Conversion.Val(INISettings.gconstExp[15].varValue)));
			Config.gFinalStepSize = checked((int)System.Math.Round(Conversion.Val(INISettings.gconstExp[16].varValue)));
			// The step size factor stays a double, so a value such as 1.5 is kept as is rather
			// than rounded.
			Config.gStepSizeFactor = Conversion.Val(INISettings.gconstExp[17].varValue);
			Config.gNTurnarounds = checked((int)System.Math.Round(Conversion.Val(INISettings.gconstExp[18].varValue)));
			Config.gNCalc = checked((int)System.Math.Round(Conversion.Val(INISettings.gconstExp[19].varValue)));
			Config.gEar = Proc.CopyArray(INISettings.gvarExp[0].varValue);
			Config.gMaskEl = Proc.CopyArray(INISettings.gvarExp[1].varValue);
			if (EventsSettings.lExpType != INISettings.glExpType)
			{
				int expType = INISettings.glExpType;
				if (expType == 0)
				{
					clsItemList itemList = FWintern.ItemList;
					itemList.Reset();
					itemList.AddCol("Index", clsItemList.ItemListFlags.ifIndex, "", 0.0, 0.0);
					itemList.AddCol("Ear", clsItemList.ItemListFlags.ifNonZero, "L;R", 0.0, 0.0);
					itemList.AddCol("Masker: El #", (clsItemList.ItemListFlags)1555, "", 1.0, 12.0);
					itemList.AddCol("Masker: Amps", (clsItemList.ItemListFlags)5651, "cu", 0.0, 127.0);
					// Responses are interval indices starting at zero: with 3 intervals for this
					// type the allowed range is 0 to 2.
					itemList.AddCol("Responses", (clsItemList.ItemListFlags)5651, "", 0.0, checked(FWintern.glExpIFC[INISettings.glExpType] - 1));
					itemList.AddCol("Correct", (clsItemList.ItemListFlags)4128, "0;1", 0.0, 0.0);
					itemList.AddCol("Turnarounds", (clsItemList.ItemListFlags)5651, "cu", 0.0, 127.0);
					itemList.AddCol("Masked Threshold", clsItemList.ItemListFlags.ifNumeric, "cu", 0.0, 0.0);
					itemList.AddCol("Masked SD", clsItemList.ItemListFlags.ifNumeric, "cu", 0.0, 0.0);
					itemList.AddCol("Description", clsItemList.ItemListFlags.ifString, "", 0.0, 0.0);
					itemList.SetOptimalColWidth();
					// SetResultList receives all the result actions as one semicolon-separated
					// string.
					My.MyProject.Forms.frmMain.SetResultList("Compute/Edit Average Results;Re-Calc. Threshold and SD [Sel. Item(s)];Plot Staircase [Sel. Item(s)];Plot fmSTC and save MATLAB figure");
				}
			}
			EventsSettings.lExpType = INISettings.glExpType;
		}
		
		public static void OnExpTypeChange(int lOld, int lNew)
		{
			// Re-selecting the same type returns here, so any timing values the user has edited
			// are kept.
			if (lOld == lNew)
			{
				return;
			}
			INISettings.gStimOutput = STIM.GENMODE.genElectricalRIB2;
			INISettings.glPreStimBreak = 50;
			My.MyProject.Forms.frmSettings.txtPreStimBreak.Text = Proc.TStr(INISettings.glPreStimBreak);
			INISettings.glPreStimVisu = 100;
			My.MyProject.Forms.frmSettings.txtPreStimVisu.Text = Proc.TStr(INISettings.glPreStimVisu);
			INISettings.glInterStimBreak = 200;
			My.MyProject.Forms.frmSettings.txtInterStimBreak.Text = Proc.TStr(INISettings.glInterStimBreak);
			INISettings.glPostStimVisu = 100;
			My.MyProject.Forms.frmSettings.txtPostStimVisu.Text = Proc.TStr(INISettings.glPostStimVisu);
			INISettings.glRepetition = 3;
			My.MyProject.Forms.frmSettings.txtRepetition.Text = Proc.TStr(INISettings.glRepetition);
		}
	}
	
}
