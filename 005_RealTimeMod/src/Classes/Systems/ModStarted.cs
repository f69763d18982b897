/*
 * Delays start-up by a count of calls, then marks itself started and can notify the player once.
 */
using GTA;

namespace RealTimeMod.Classes.Systems
{
	public class ModStarted
	{
		private int timer;
		private bool started;

		public ModStarted()
		{
			timer = 30;
			started = false;
		}

		public bool Initialized => started;
		public void Check(bool showMessage = true, string message = "RealTimeMod has reloaded!")
		{
			// Starting at 30, the 31st call is the one that sets started.
			if (started || timer > 0)
				timer--;
			else
			{
				started = true;
				if (showMessage)
					UI.Notify(message, true);
			}
		}
	}
}
