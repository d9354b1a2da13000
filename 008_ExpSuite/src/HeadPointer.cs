/*
 * Shows, colours and hides a crosshair circle through ViWo parameters, and reads the direction
 * only from tracker sensor 0, with no tracker-mode check. Prepare hides the hand pointer, shows
 * the crosshair and registers OnResponse with frmExp. CheckOrientation compares the direction,
 * relative to a target, with the limits in slot 0 of the tracker min/max settings. On a violation
 * it sets the ERROR colour, and a one-shot 300 ms timer sets it back to OK.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Threading;

namespace ExpSuite
{
  [StandardModule()]
  internal sealed class HeadPointer
  {
    /// <summary>
    /// Pending one-shot timer that ends the ERROR colour; null when none is running.
    /// </summary>
    static Timer mTimer;
    /// <summary>
    /// A non-empty status from the tracker read counts as a timeout and leaves sAzi and sEle
    /// unchanged; otherwise both are negated and reduced with %, e.g. a reading of -370 gives 10.
    /// </summary>
    public static string GetResponse(ref double sAzi, ref double sEle)
    {
      Tracker.TrackerSensor currVal = default;
      if (Microsoft.VisualBasic.Strings.Len(Tracker.GetCurrentValues(-200, 0, ref currVal)) > 0)
      {
        return "Tracker time out";
      }

      sAzi = -currVal.sngA % 360d;
      sEle = -currVal.sngE % 360d;
      return "";
    }

    public static string SetState(ref string szState)
    {
      int lParameterIndex;
      if (!ViWo.gblnViWoLoaded)
      {
        return "";
      }

      // The colour parameter name is built from szState; when ViWo is not loaded this is a no-op
      // that reports success.
      lParameterIndex = ViWo.GetParameterIndex("CROSSHAIR: COLOR " + szState);
      if (lParameterIndex < 0)
      {
        return "Parameter not found";
      }

      ViWo.SendParameter(ViWo.gviwoparParameters[lParameterIndex]);
      return "";
    }

    /// <summary>
    /// HandPointer.Hide clears the frmExp callback, so this callback is registered after it.
    /// </summary>
    public static void Prepare(ref string szText)
    {
      HandPointer.Hide();
      Auxi.OSDText(ref szText);
      string szState = "OK";
      SetState(ref szState);
      Show();
      ExpSuite.My.MyProject.Forms.frmExp.SetOnResponseCallback(OnResponse);
    }

    public static string Show()
    {
      int lParameterIndex;
      if (!ViWo.gblnViWoLoaded)
      {
        return "";
      }

      lParameterIndex = ViWo.GetParameterIndex("CROSSHAIR: SHOW CIRCLE");
      if (lParameterIndex < 0)
      {
        return "Parameter not found";
      }

      ViWo.gviwoparParameters[lParameterIndex].Value = "1";
      ViWo.SendParameter(ViWo.gviwoparParameters[lParameterIndex]);
      ViWo.SendParameterToMIDI(ViWo.gviwoparParameters[lParameterIndex]);
      return "";
    }

    public static string Hide()
    {
      int lParameterIndex;
      // Cleared before the ViWo check, so the callback is removed even without ViWo.
      ExpSuite.My.MyProject.Forms.frmExp.SetOnResponseCallback(null);
      if (!ViWo.gblnViWoLoaded)
      {
        return "";
      }

      lParameterIndex = ViWo.GetParameterIndex("CROSSHAIR: SHOW CIRCLE");
      if (lParameterIndex < 0)
      {
        return "Parameter not found";
      }

      ViWo.gviwoparParameters[lParameterIndex].Value = "0";
      ViWo.SendParameter(ViWo.gviwoparParameters[lParameterIndex]);
      ViWo.SendParameterToMIDI(ViWo.gviwoparParameters[lParameterIndex]);
      return "";
    }

    public static void OnResponse(int lResponse)
    {
      Tracker.TrackerSensor currVal = default;
      // Reads the tracker with a first argument of 0 and discards both the values and the status
      // string.
      Tracker.GetCurrentValues(0, 0, ref currVal);
    }

    /// <summary>
    /// Returns 0 only when the direction lies outside the enabled limits; a tracker timeout returns
    /// 1 with szErr set, and an in-range direction returns 1 with szErr empty.
    /// </summary>
    public static int CheckOrientation(ref string szErr, ref double sAzi, ref double sEle)
    {
      Tracker.TrackerSensor currVal = default;
      double sMinA, sMaxA;
      double handA, handE;
      if (Microsoft.VisualBasic.Strings.Len(Tracker.GetCurrentValues(-200, 0, ref currVal)) > 0)
      {
        szErr = "CheckOrientation: Tracker time out";
        return 1;
      }

      handA = (Conversion.Val(-currVal.sngA) - sAzi) % 360d;
      handE = (Conversion.Val(-currVal.sngE) - sEle) % 360d;
      // Wraps the difference into -180..180: a negated reading of 350 against target 10 gives 340,
      // which becomes -20.
      if (handA > 180.0)
      {
        handA -= 360;
      }
      else if (handA < -180L)
      {
        handA += 360;
      }

      if (handE > 180.0)
      {
        handE -= 360;
      }
      else if (handE < -180L)
      {
        handE += 360;
      }

      // Bit 8 of lStatus enables the azimuth limit and bit 16 the elevation limit; a disabled
      // limit takes the value itself, so that comparison cannot fail.
      if ((INISettings.gtsTrackerMin[0].lStatus & 8) != 0)
      {
        sMinA = INISettings.gtsTrackerMin[0].sngA;
      }
      else
      {
        sMinA = handA;
      }

      double handMinE;
      if ((INISettings.gtsTrackerMin[0].lStatus & 16) != 0)
      {
        handMinE = INISettings.gtsTrackerMin[0].sngE;
      }
      else
      {
        handMinE = handE;
      }

      if ((INISettings.gtsTrackerMax[0].lStatus & 8) != 0)
      {
        sMaxA = INISettings.gtsTrackerMax[0].sngA;
      }
      else
      {
        sMaxA = handA;
      }

      double sMaxE;
      if ((INISettings.gtsTrackerMax[0].lStatus & 16) != 0)
      {
        sMaxE = INISettings.gtsTrackerMax[0].sngE;
      }
      else
      {
        sMaxE = handE;
      }

      // Non-short-circuit | evaluates all four tests; any single breach gives ERROR.
      if (handA > sMaxA | handA < sMinA | handE > sMaxE | handE < handMinE)
      {
        string szState = "ERROR";
        SetState(ref szState);
        // Restarting means repeated breaches keep ERROR for 300 ms after the latest one.
        TimerStop();
        TimerStart(300);
        return 0;
      }

      szErr = "";
      return 1;
    }

    /// <summary>
    /// Fires once on a thread-pool thread, dropping the timer before restoring OK.
    /// </summary>
    private static void TimerElapsed(object stateInfo)
    {
      TimerStop();

      string szState = "OK";
      SetState(ref szState);
    }

    /// <summary>
    /// Replaces any pending timer; Timeout.Infinite as period prevents repeats.
    /// </summary>
    private static void TimerStart(int lTimeOut)
    {
      TimerStop();
      var timerDelegate = new TimerCallback(TimerElapsed);
      mTimer = new Timer(timerDelegate, null, lTimeOut, Timeout.Infinite);
    }

    private static void TimerStop()
    {
      // Disposing and nulling lets this be called repeatedly.
      if (!Information.IsNothing(mTimer))
      {
        mTimer.Dispose();
        mTimer = null;
      }
    }
  }
}
