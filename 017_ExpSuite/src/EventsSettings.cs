/*
 * Applies the settings form's experiment values to the global Config state and keeps the settings
 * layout in step with the experiment type. OnLoad hides the fitting tabs and switches off the
 * offset boxes. OnSet copies the variable and constant tables from INISettings into Config,
 * rebuilds the ItemList columns when the type has changed, and warns about large HRTF tables.
 * OnExpTypeChange rewrites the descriptors of several INISettings entries so that the settings UI
 * offers or disables them for the new type. mlExpType is the only state held here, and only OnSet
 * reads and writes it.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using FWintern;

namespace ExpSuite {
  internal static class EventsSettings {
    /// <summary>
    /// Experiment type whose column layout OnSet last built. It starts at the default 0, so if the
    /// first OnSet sees type 0, the columns are left as they already are.
    /// </summary>
    private static int mlExpType;

    private static string[ , ] varTempConst = new string[8 , 4];

    /// <summary>
    /// Hides both fitting tabs and passes false to Proc.TextBoxState for the left and right offset
    /// boxes, so these controls start out unused each time the form loads.
    /// </summary>
    public static void OnLoad() {
      var form = ExpSuite.My.MyProject.Forms.frmSettings;
      form.tabFittingLeft.Visible = false;
      form.tabFittingRight.Visible = false;

      Proc.TextBoxState(form.txtOffsetL , false);
      Proc.TextBoxState(form.txtOffsetR , false);
    }

    public static void OnSet() {
      // The gvarExp indices 0 to 5 map by position to elevation, azimuth, sound, amp, HRTF and
      // map. Reordering the table would silently swap these globals. Each array goes through
      // Proc.CopyArray rather than being assigned directly.
      Config.gElevation = Proc.CopyArray(INISettings.gvarExp[0].varValue);
      Config.gAzimuth = Proc.CopyArray(INISettings.gvarExp[1].varValue);
      Config.gSound = Proc.CopyArray(INISettings.gvarExp[2].varValue);
      Config.gAmp = Proc.CopyArray(INISettings.gvarExp[3].varValue);
      Config.gHRTF = Proc.CopyArray(INISettings.gvarExp[4].varValue);
      Config.gMap = Proc.CopyArray(INISettings.gvarExp[5].varValue);
      // Conversion.Val reads the leading numeric part of the text and gives 0 for text that is not
      // numeric. Math.Round then rounds halves to even, so "1024.6" becomes 1025 and "2.5" becomes
      // 2. The checked cast throws OverflowException for values outside the int range. Constants
      // 3, 10 and up are not read here.
      Config.glWinS = checked((int)System.Math.Round(Conversion.Val(INISettings.gconstExp[0].varValue)));
      Config.gsScaling = Conversion.Val(INISettings.gconstExp[1].varValue);
      // Conversions.ToBoolean accepts "True" and "False" or numeric text, where any nonzero value
      // counts as true. Other text throws InvalidCastException, which ends OnSet with only part of
      // Config updated.
      Config.gblnHandMethod = Conversions.ToBoolean(INISettings.gconstExp[2].varValue);
      Config.gblnShowTarget = Conversions.ToBoolean(INISettings.gconstExp[4].varValue);
      Config.gsRovingLevel = Conversion.Val(INISettings.gconstExp[5].varValue);
      Config.glLowerFreq = checked((int)System.Math.Round(Conversion.Val(INISettings.gconstExp[6].varValue)));
      Config.glUpperFreq = checked((int)System.Math.Round(Conversion.Val(INISettings.gconstExp[7].varValue)));
      Config.gsAlpha = Conversion.Val(INISettings.gconstExp[8].varValue);
      Config.glGaussRate = checked((int)System.Math.Round(Conversion.Val(INISettings.gconstExp[9].varValue)));
      // Resets glExpHUIID to 0 every time settings are applied.
      INISettings.glExpHUIID = 0;

      // resize focus widget if required
      if (mlExpType != INISettings.glExpType) {
        // resize focus widget
        if (INISettings.glExpType >= 3) {
          // Reset clears the old columns so that the AddCol calls below build the whole layout
          // from scratch. AddCol takes the caption, the flags, a unit or file filter, and a min
          // and max. This layout has 15 columns. It is the only one with "Map Index", which sits
          // between "HRTF Index" and "Amp".
          FWintern.ItemList.Reset();
          FWintern.ItemList.AddCol("Index" , FWintern.clsItemList.ItemListFlags.ifIndex , "" , 0d , 0d);
          FWintern.ItemList.AddCol("Sound" , FWintern.clsItemList.ItemListFlags.ifString , "" , 0d , 0d);
          // The third argument is used here as a file filter, so the HRTF set can be picked from
          // .sofa or .mat files.
          FWintern.ItemList.AddCol("HRTF Set" , clsItemList.ItemListFlags.ifFilename , "*.sofa;*.mat" , 0d , 0d);
          // The horizontal slider runs from 0 to 10, which matches the ten HRTF sets that the
          // check at the end of OnSet allows.
          FWintern.ItemList.AddCol("HRTF Index" , (FWintern.clsItemList.ItemListFlags)(FWintern.clsItemList.ItemListFlags.ifSliderH | FWintern.clsItemList.ItemListFlags.ifLink | FWintern.clsItemList.ItemListFlags.ifEdit) , "" , 0d , 10d);
          FWintern.ItemList.AddCol("Map Index" , FWintern.clsItemList.ItemListFlags.ifString , "" , 0d , 0d);
          // The vertical slider runs from -100 to 100 dB. "Actual Amp" below reaches 120 dB
          // instead.
          FWintern.ItemList.AddCol("Amp" , (FWintern.clsItemList.ItemListFlags)(FWintern.clsItemList.ItemListFlags.ifSliderV | FWintern.clsItemList.ItemListFlags.ifLink | FWintern.clsItemList.ItemListFlags.ifEdit) , "dB" , -100d , 100d);
          FWintern.ItemList.AddCol("Target A" , FWintern.clsItemList.ItemListFlags.ifString , "" , 0d , 0d);
          FWintern.ItemList.AddCol("Target E" , FWintern.clsItemList.ItemListFlags.ifString , "" , 0d , 0d);
          FWintern.ItemList.AddCol("Response A" , FWintern.clsItemList.ItemListFlags.ifEdit , "" , 0d , 0d);
          FWintern.ItemList.AddCol("Response E" , FWintern.clsItemList.ItemListFlags.ifEdit , "" , 0d , 0d);
          FWintern.ItemList.AddCol("Actual Amp" , (FWintern.clsItemList.ItemListFlags)(FWintern.clsItemList.ItemListFlags.ifSliderV | FWintern.clsItemList.ItemListFlags.ifLink | FWintern.clsItemList.ItemListFlags.ifEdit) , "dB" , -100d , 120d);
          FWintern.ItemList.AddCol("Actual Sound" , FWintern.clsItemList.ItemListFlags.ifString , "" , 0d , 0d);
          // The repetitions slider is given 0 to 0 as its range and, unlike the amplitude sliders,
          // has no ifLink flag.
          FWintern.ItemList.AddCol("Repetitions" , (FWintern.clsItemList.ItemListFlags)(FWintern.clsItemList.ItemListFlags.ifSliderV | FWintern.clsItemList.ItemListFlags.ifEdit) , "" , 0d , 0d);
          FWintern.ItemList.AddCol("RT" , FWintern.clsItemList.ItemListFlags.ifString , "" , 0d , 0d);
          FWintern.ItemList.AddCol("Description" , FWintern.clsItemList.ItemListFlags.ifString , "" , 0d , 0d);
          // Runs after every column has been added, so the widths take all captions into account.
          FWintern.ItemList.SetOptimalColWidth();
        } else if (INISettings.glExpType == 2) {
          // Type 2 layout with 13 columns: it has no "Map Index" and no "Repetitions" column.
          FWintern.ItemList.Reset();
          FWintern.ItemList.AddCol("Index" , FWintern.clsItemList.ItemListFlags.ifIndex , "" , 0d , 0d);
          FWintern.ItemList.AddCol("Sound" , FWintern.clsItemList.ItemListFlags.ifString , "" , 0d , 0d);
          FWintern.ItemList.AddCol("HRTF Set" , clsItemList.ItemListFlags.ifFilename , "*.sofa;*.mat" , 0d , 0d);
          FWintern.ItemList.AddCol("HRTF Index" , (FWintern.clsItemList.ItemListFlags)(FWintern.clsItemList.ItemListFlags.ifSliderH | FWintern.clsItemList.ItemListFlags.ifLink | FWintern.clsItemList.ItemListFlags.ifEdit) , "" , 0d , 10d);
          FWintern.ItemList.AddCol("Amp" , (FWintern.clsItemList.ItemListFlags)(FWintern.clsItemList.ItemListFlags.ifSliderV | FWintern.clsItemList.ItemListFlags.ifLink | FWintern.clsItemList.ItemListFlags.ifEdit) , "dB" , -100d , 100d);
          FWintern.ItemList.AddCol("Target A" , FWintern.clsItemList.ItemListFlags.ifString , "" , 0d , 0d);
          FWintern.ItemList.AddCol("Target E" , FWintern.clsItemList.ItemListFlags.ifString , "" , 0d , 0d);
          FWintern.ItemList.AddCol("Response A" , FWintern.clsItemList.ItemListFlags.ifEdit , "" , 0d , 0d);
          FWintern.ItemList.AddCol("Response E" , FWintern.clsItemList.ItemListFlags.ifEdit , "" , 0d , 0d);
          FWintern.ItemList.AddCol("Actual Amp" , (FWintern.clsItemList.ItemListFlags)(FWintern.clsItemList.ItemListFlags.ifSliderV | FWintern.clsItemList.ItemListFlags.ifLink | FWintern.clsItemList.ItemListFlags.ifEdit) , "dB" , -100d , 120d);
          FWintern.ItemList.AddCol("Actual Sound" , FWintern.clsItemList.ItemListFlags.ifString , "" , 0d , 0d);
          FWintern.ItemList.AddCol("RT" , FWintern.clsItemList.ItemListFlags.ifString , "" , 0d , 0d);
          FWintern.ItemList.AddCol("Description" , FWintern.clsItemList.ItemListFlags.ifString , "" , 0d , 0d);
          FWintern.ItemList.SetOptimalColWidth();
        } else {
          // Layout for types below 2, with 14 columns. It is the type 3 layout without "Map
          // Index".
          FWintern.ItemList.Reset();
          FWintern.ItemList.AddCol("Index" , FWintern.clsItemList.ItemListFlags.ifIndex , "" , 0d , 0d);
          FWintern.ItemList.AddCol("Sound" , FWintern.clsItemList.ItemListFlags.ifString , "" , 0d , 0d);
          FWintern.ItemList.AddCol("HRTF Set" , clsItemList.ItemListFlags.ifFilename , "*.sofa;*.mat" , 0d , 0d);
          FWintern.ItemList.AddCol("HRTF Index" , (FWintern.clsItemList.ItemListFlags)(FWintern.clsItemList.ItemListFlags.ifSliderH | FWintern.clsItemList.ItemListFlags.ifLink | FWintern.clsItemList.ItemListFlags.ifEdit) , "" , 0d , 10d);
          FWintern.ItemList.AddCol("Amp" , (FWintern.clsItemList.ItemListFlags)(FWintern.clsItemList.ItemListFlags.ifSliderV | FWintern.clsItemList.ItemListFlags.ifLink | FWintern.clsItemList.ItemListFlags.ifEdit) , "dB" , -100d , 100d);
          FWintern.ItemList.AddCol("Target A" , FWintern.clsItemList.ItemListFlags.ifString , "" , 0d , 0d);
          FWintern.ItemList.AddCol("Target E" , FWintern.clsItemList.ItemListFlags.ifString , "" , 0d , 0d);
          FWintern.ItemList.AddCol("Response A" , FWintern.clsItemList.ItemListFlags.ifEdit , "" , 0d , 0d);
          FWintern.ItemList.AddCol("Response E" , FWintern.clsItemList.ItemListFlags.ifEdit , "" , 0d , 0d);
          FWintern.ItemList.AddCol("Actual Amp" , (FWintern.clsItemList.ItemListFlags)(FWintern.clsItemList.ItemListFlags.ifSliderV | FWintern.clsItemList.ItemListFlags.ifLink | FWintern.clsItemList.ItemListFlags.ifEdit) , "dB" , -100d , 120d);
          FWintern.ItemList.AddCol("Actual Sound" , FWintern.clsItemList.ItemListFlags.ifString , "" , 0d , 0d);
          FWintern.ItemList.AddCol("Repetitions" , (FWintern.clsItemList.ItemListFlags)(FWintern.clsItemList.ItemListFlags.ifSliderV | FWintern.clsItemList.ItemListFlags.ifEdit) , "" , 0d , 0d);
          FWintern.ItemList.AddCol("RT" , FWintern.clsItemList.ItemListFlags.ifString , "" , 0d , 0d);
          FWintern.ItemList.AddCol("Description" , FWintern.clsItemList.ItemListFlags.ifString , "" , 0d , 0d);
          FWintern.ItemList.SetOptimalColWidth();
        }

        // The type is stored only after a rebuild, so later OnSet calls with the same type leave
        // the existing columns alone.
        mlExpType = INISettings.glExpType;
      }

      // check config
      if (!Information.IsNothing(Config.gHRTF)) {
        // The IsNothing check keeps UBound from being called on an empty Config.gHRTF. With VB's
        // zero lower bound, an upper bound of 10 means 11 sets, which triggers the warning. The
        // message does not stop OnSet, and Config.gHRTF keeps all of its rows.
        if (Information.UBound(Config.gHRTF , 1) > 9) {
          Interaction.MsgBox("More than 10 HRTF Sets are not supported (yet)!" , MsgBoxStyle.Exclamation , "Number of HRTF Sets");
        }
      }
    }

    public static void OnChange(int lExpType) {
    }

    /// <summary>
    /// Returns early when the type has not changed. Otherwise the branches for lNew &gt;= 3 and
    /// lNew &lt; 3 cover every value, so each call rewrites constants 6 to 9 and variable 5. Only
    /// descriptors and defaults change here; stored values are left alone until applied elsewhere.
    /// For example, a switch from 2 to 3 sets the pulse rate default to 1000 and enables those
    /// constants.
    /// </summary>
    public static void OnExpTypeChange(int lOld , int lNew) {
      if (lOld == lNew)
        return;

      // adapt constants
      if (lNew >= 3) {
        // vocoded signals
        {
          // ref binds to the array element itself, so these assignments land in
          // INISettings.gconstExp rather than in a local copy.
          ref var withBlock = ref INISettings.gconstExp[6];
          withBlock.szName = "Lower Frequency Boundary";
          withBlock.szDescription = "Lower-frequency boundary for output band calculation. This is defines the range that the signal is mapped to.";
          withBlock.szUnit = "Hz";
          withBlock.Flags = VariableFlags.vfNumeric;
          withBlock.varDefault = "300";
        }
        {
          ref var withBlock1 = ref INISettings.gconstExp[7];
          withBlock1.szName = "Upper Frequency Boundary";
          withBlock1.szDescription = "Upper-frequency boundary for output band calculation. This is defines the range that the signal is mapped to.";
          withBlock1.szUnit = "Hz";
          withBlock1.Flags = VariableFlags.vfNumeric;
          withBlock1.varDefault = "8500";
        }
        {
          // No szUnit is set for alpha, so it keeps whatever unit the entry already had.
          ref var withBlock2 = ref INISettings.gconstExp[8];
          withBlock2.szName = "alpha";
          withBlock2.szDescription = "Determines the shape factor of Gaussian pulses.";
          withBlock2.Flags = VariableFlags.vfNumeric;
          withBlock2.varDefault = "0.33";
        }

        {
          ref var withBlock3 = ref INISettings.gconstExp[9];
          withBlock3.szName = "Pulse rate";
          withBlock3.szDescription = "Rate of Gaussian pulses for vocoding.";
          withBlock3.szUnit = "pps";
          withBlock3.Flags = VariableFlags.vfNumeric;
          withBlock3.varDefault = "1000";
        }

        // variable cutoffs
        {
          // The mapping is a string variable, so its default goes into szDefault and not
          // varDefault. Here ";" separates the two maps in "Ref;Log12".
          ref var withBlock4 = ref INISettings.gvarExp[5];
          withBlock4.szName = "Mapping";
          withBlock4.szDescription = "Define corners in vector with spaces. Or use custom maps: Ref, Log3, Log6, Log9, Log12, Log18, Log24, Log12ER. Non-integer values will be rounded.";
          withBlock4.szUnit = "";
          withBlock4.Flags = VariableFlags.vfString;
          withBlock4.dMin = 0;
          withBlock4.szDefault = "Ref;Log12";
        }
      }

      // Same names and descriptions as above, but every entry adds vfDisabled. The defaults also
      // differ: alpha becomes 0.28 instead of 0.33, and the pulse rate becomes 100 instead of
      // 1000.
      if (lNew < 3) {
        // regular filters
        {
          ref var withBlock5 = ref INISettings.gconstExp[6];
          withBlock5.szName = "Lower Frequency Boundary";
          withBlock5.szDescription = "Lower-frequency boundary for output band calculation. This is defines the range that the signal is mapped to.";
          withBlock5.szUnit = "Hz";
          withBlock5.Flags = VariableFlags.vfNumeric | VariableFlags.vfDisabled;
          withBlock5.varDefault = "300";
        }
        {
          ref var withBlock6 = ref INISettings.gconstExp[7];
          withBlock6.szName = "Upper Frequency Boundary";
          withBlock6.szDescription = "Upper-frequency boundary for output band calculation. This is defines the range that the signal is mapped to.";
          withBlock6.szUnit = "Hz";
          withBlock6.Flags = VariableFlags.vfNumeric | VariableFlags.vfDisabled;
          withBlock6.varDefault = "8500";
        }
        {
          ref var withBlock7 = ref INISettings.gconstExp[8];
          withBlock7.szName = "alpha";
          withBlock7.szDescription = "Determines the shape factor of Gaussian pulses.";
          withBlock7.Flags = VariableFlags.vfNumeric | VariableFlags.vfDisabled;
          withBlock7.varDefault = "0.28";
        }

        {
          ref var withBlock8 = ref INISettings.gconstExp[9];
          withBlock8.szName = "Pulse rate";
          withBlock8.szDescription = "Rate of Gaussian pulses for vocoding.";
          withBlock8.szUnit = "pps";
          withBlock8.Flags = VariableFlags.vfNumeric | VariableFlags.vfDisabled;
          withBlock8.varDefault = "100";
        }

        // variable cutoffs
        {
          ref var withBlock9 = ref INISettings.gvarExp[5];
          withBlock9.szName = "Mapping";
          withBlock9.szDescription = "Define corners in vector with spaces. Or use custom maps: Ref, Log3, Log6, Log9, Log12, Log18, Log24, Log12ER. Non-integer values will be rounded.";
          withBlock9.szUnit = "";
          withBlock9.Flags = VariableFlags.vfString | VariableFlags.vfDisabled;
          withBlock9.dMin = 0;
          withBlock9.szDefault = "Ref;Log12";
        }
      }

      // Only the flags of constants 11 and 12 change. Type 2 leaves them with vfDisabled alone,
      // which drops vfNumeric, vfUser and vfHidden. Every other type sets them back to numeric,
      // user and hidden.
      if (lNew == 2) {
        // already vocoded coding
        INISettings.gconstExp[11].Flags = VariableFlags.vfDisabled;
        INISettings.gconstExp[12].Flags = VariableFlags.vfDisabled;
      }
      else {
        INISettings.gconstExp[11].Flags = VariableFlags.vfNumeric | VariableFlags.vfUser | VariableFlags.vfHidden;
        INISettings.gconstExp[12].Flags = VariableFlags.vfNumeric | VariableFlags.vfUser | VariableFlags.vfHidden;
      }
    }
  }
}
