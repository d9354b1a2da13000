/*
 * Shows, colours and hides a pointer through ViWo parameters, and reads a pointing direction from
 * tracker sensor 1 when INIOptions.glTrackerMode is 2, otherwise from a space-separated ViWo
 * reply. Prepare shows the pointer and registers OnResponse with frmExp. OnResponse clears
 * ViWo.gszViWoResponse and requests an orientation, and GetResponse or CheckOrientation then poll
 * until a reply arrives or FWintern.gblnCancel is set. A limit violation in CheckOrientation shows
 * the ERROR colour for 300 ms through a one-shot timer.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Threading;

namespace ExpSuite
{
  [StandardModule()]
  internal sealed class HandPointer
  {
    /// <summary>
    /// One-shot timer that sets the colour back from ERROR to OK; it is null while no ERROR display
    /// is pending.
    /// </summary>
    static Timer mTimer;
    /// <summary>
    /// Returns an empty string after filling sAzi and sEle, or an error text with them unchanged;
    /// cancel also returns an empty string and leaves them unchanged.
    /// </summary>
    public static string GetResponse(ref double sAzi, ref double sEle)
    {
      Tracker.TrackerSensor currVal = default;

      if (INIOptions.glTrackerMode == 2)
      {
        if (Microsoft.VisualBasic.Strings.Len(Tracker.GetCurrentValues(-200, 1, ref currVal)) > 0)
        {
          return "Tracker time out";
        }

        // Negating before % keeps the sign of the negated value: a reading of -370 gives 370 % 360
        // = 10.
        sAzi = -currVal.sngA % 360d;
        sEle = -currVal.sngE % 360d;
      }
      else
      {
        // Pumps window messages so the reply and the cancel flag can arrive; the loop has no
        // timeout.
        do
          System.Windows.Forms.Application.DoEvents();
        while (!(Strings.Len(ViWo.gszViWoResponse) > 0L | FWintern.gblnCancel));
        if (FWintern.gblnCancel)
        {
          return "";
        }

        var szAzi = Strings.Split(ViWo.gszViWoResponse, " ");
        // Token 0 is skipped, so "ori 30 -10" gives 30 and -10; Val yields 0 for a non-numeric
        // token.
        if (Proc.GetUbound(szAzi) >= 2)
        {
          sAzi = Conversion.Val(szAzi[1]);
          sEle = Conversion.Val(szAzi[2]);
        }
        else
        {
          return "Wrong response:" + ViWo.gszViWoResponse;
        }
      }

      return "";
    }

    /// <summary>
    /// HeadPointer.Hide clears the frmExp callback, so OnResponse is registered last to survive it.
    /// </summary>
    public static string Prepare(ref string szText)
    {
      HeadPointer.Hide();
      Auxi.OSDText(ref szText);
      string szState = "OK";
      SetState(ref szState);
      Show();
      ExpSuite.My.MyProject.Forms.frmExp.SetOnResponseCallback(OnResponse);
      return "";
    }

    /// <summary>
    /// Picks the parameter named after szState, e.g. "OK" or "ERROR"; without ViWo loaded it does
    /// nothing and reports success.
    /// </summary>
    public static string SetState(ref string szState)
    {
      int lParameterIndex;
      if (!ViWo.gblnViWoLoaded)
      {
        return "";
      }

      lParameterIndex = ViWo.GetParameterIndex("POINTER: PROJECTION: COLOR " + szState);
      if (lParameterIndex < 0)
      {
        return "Parameter not found";
      }

      ViWo.SendParameter(ViWo.gviwoparParameters[lParameterIndex]);
      return "";
    }

    public static string Show()
    {
      int lParameterIndex;
      if (!ViWo.gblnViWoLoaded)
      {
        return "";
      }

      lParameterIndex = ViWo.GetParameterIndex("POINTER: SHOW");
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
      // Cleared before the ViWo check, so responses stop triggering requests even when ViWo is not
      // loaded.
      ExpSuite.My.MyProject.Forms.frmExp.SetOnResponseCallback(null);
      if (!ViWo.gblnViWoLoaded)
      {
        return "";
      }

      lParameterIndex = ViWo.GetParameterIndex("POINTER: SHOW");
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
      // The Next response is ignored and does not trigger an orientation request.
      if (lResponse == frmExp.RESP_NEXT)
      {
        return;
      }

      // Clearing first makes the wait loops wait for the answer to this request, not an older
      // reply.
      ViWo.gszViWoResponse = "";
      ViWo.Send("/Pointer/GetOrientation");
    }

    /// <summary>
    /// Returns 0 only when the direction relative to sAzi and sEle is out of limits; timeouts, bad
    /// replies, cancel and in-range all return 1.
    /// </summary>
    public static int CheckOrientation(ref string szErr, ref double sAzi, ref double sEle)
    {
      Tracker.TrackerSensor currVal = default;
      double handA, handE;
      double sMinA, sMaxA;
      if (INIOptions.glTrackerMode == 2)
      {
        if (Microsoft.VisualBasic.Strings.Len(Tracker.GetCurrentValues(-200, 1, ref currVal)) > 0)
        {
          szErr = "CheckOrientation: Tracker time out";
          return 1;
        }

        // The target is subtracted before reducing: a negated reading of 350 against target 10
        // gives 340.
        handA = (Conversion.Val(-currVal.sngA) - sAzi) % 360d;
        handE = (Conversion.Val(-currVal.sngE) - sEle) % 360d;
      }
      else
      {
        do
          System.Windows.Forms.Application.DoEvents();
        while (!(Strings.Len(ViWo.gszViWoResponse) > 0L | FWintern.gblnCancel));
        if (FWintern.gblnCancel)
        {
          szErr = "";
          return 1;
        }

        var szAzi = Strings.Split(ViWo.gszViWoResponse, " ");
        if (Proc.GetUbound(szAzi) >= 2)
        {
          handA = (Conversion.Val(szAzi[1]) - sAzi) % 360d;
          handE = (Conversion.Val(szAzi[2]) - sEle) % 360d;
        }
        else
        {
          szErr = "Wrong response from ViWo: " + ViWo.gszViWoResponse;
          return 1;
        }
      }

      // Wraps into -180..180, so 340 becomes -20 and -200 becomes 160.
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

      // Bit 8 enables the azimuth limit and bit 16 the elevation limit of slot 1; a disabled limit
      // equals the value itself, so it never fails.
      if ((INISettings.gtsTrackerMin[1].lStatus & 8) != 0)
      {
        sMinA = INISettings.gtsTrackerMin[1].sngA;
      }
      else
      {
        sMinA = handA;
      }

      double handMinE;
      if ((INISettings.gtsTrackerMin[1].lStatus & 16) != 0)
      {
        handMinE = INISettings.gtsTrackerMin[1].sngE;
      }
      else
      {
        handMinE = handE;
      }

      if ((INISettings.gtsTrackerMax[1].lStatus & 8) != 0)
      {
        sMaxA = INISettings.gtsTrackerMax[1].sngA;
      }
      else
      {
        sMaxA = handA;
      }

      double sMaxE;
      if ((INISettings.gtsTrackerMax[1].lStatus & 16) != 0)
      {
        sMaxE = INISettings.gtsTrackerMax[1].sngE;
      }
      else
      {
        sMaxE = handE;
      }

      if (handA > sMaxA | handA < sMinA | handE > sMaxE | handE < handMinE)
      {
        string szState = "ERROR";
        SetState(ref szState);
        // Restarting keeps ERROR for 300 ms after the latest failure.
        TimerStop();
        TimerStart(300);
        szErr = "";
        return 0;
      }

      szErr = "";
      return 1;
    }

    /// <summary>
    /// Runs on a thread-pool thread and drops the timer before restoring OK.
    /// </summary>
    private static void TimerElapsed(object stateInfo)
    {
      TimerStop();

      string szState = "OK";
      SetState(ref szState);
    }

    private static void TimerStart(int lTimeOut)
    {
      TimerStop();
      var timerDelegate = new TimerCallback(TimerElapsed);
      // Timeout.Infinite as period makes the timer fire once.
      mTimer = new Timer(timerDelegate, null, lTimeOut, Timeout.Infinite);
    }

    private static void TimerStop()
    {
      if (!Information.IsNothing(mTimer))
      {
        mTimer.Dispose();
        mTimer = null;
      }
    }
  }
}
