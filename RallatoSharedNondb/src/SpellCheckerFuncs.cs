/*
 * Wraps the SpellingCheckerEngine calls used on Win32 control handles, plus a tooltip helper for
 * the spell-check button. Before each check call, the engine key is registered through SetKey if
 * m_nKey is still zero, so the first check of any kind does the registration. Background checks
 * mark words in red.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Sentry;

namespace Rallato.Shared.Nondb
{
	public class SpellCheckerFuncs
	{
		/// <summary>
		/// Zero means the key has not yet been passed to the engine.
		/// </summary>
		static private int m_nKey=0;

		static private int SetKey()
		{
			m_nKey = 123456789;
			SpellingCheckerEngine.SetKey(m_nKey);
			return m_nKey;
		}
		
		static public void CheckControlText(IntPtr hOwnerDialog,IntPtr hControl)
		{
			if (m_nKey == 0)
				m_nKey = SetKey();		

			// The completion box appears only when CheckCtrlDlg returns a positive value.
			if (SpellingCheckerEngine.CheckCtrlDlg(hOwnerDialog,hControl,false) > 0)
			{
				MessageBox.Show("The spelling check is complete.", "Check Spelling", MessageBoxButtons.OK, MessageBoxIcon.Information);
			}
		}

		static public void CheckCtrlBackgroundNotify(IntPtr hControl)
		{
			if (m_nKey == 0)
				m_nKey = SetKey();
			
			SpellingCheckerEngine.CheckCtrlBackgroundNotify(hControl, 1, Color.Red);
		}

		static public void CheckCtrlBackgroundRecheckAll(IntPtr hControl)
		{
			if (m_nKey == 0)
				m_nKey = SetKey();
			
			SpellingCheckerEngine.CheckCtrlBackgroundRecheckAll(hControl, 1, Color.Red);
		}

		static public void CheckCtrlBackgroundMenu(IntPtr hControl, int xPos, int yPos)
		{
			if (m_nKey == 0)
				m_nKey = SetKey();
			
			SpellingCheckerEngine.CheckCtrlBackgroundMenu(hControl, xPos, yPos, 1, Color.Red);	
		}

		/// <summary>
		/// Each call creates a new ToolTip for the control.
		/// </summary>
		public static void SetBtnToolTip(Control control)
		{
			ToolTip tt = new ToolTip();
			tt.AutoPopDelay = 5000;
			tt.InitialDelay = 500;
			tt.ReshowDelay = 500;
			tt.ShowAlways = true;
			tt.SetToolTip(control, "Check Spelling (Alt + 1)");
		}
	}
}
