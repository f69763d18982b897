/*
 * Script that sets the game's clock to the computer's local time on each tick once the startup
 * countdown finishes.
 */
using GTA;
using RealTimeMod.Classes.Systems;
using System;

namespace RealTimeMod
{
	public class RealTimeMod : Script
	{
		private ModStarted modStarted;
		private ModSettings modSettings;

		public RealTimeMod()
		{
			Interval = 10;
			modSettings = ModSettings.Load();
			// When the mod is disabled, no Tick handler is attached, so the unset modStarted is
			// never read.
			if (modSettings.ModIsEnabled)
			{
				modStarted = new ModStarted();
				Tick += onTick;
			}
		}

		private void onTick(object sender, EventArgs e)
		{
			if (modStarted.Initialized)
				World.CurrentDayTime = DateTime.Now.TimeOfDay;
			else
				modStarted.Check();
		}
	}
}
