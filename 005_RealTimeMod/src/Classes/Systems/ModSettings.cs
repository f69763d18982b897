/*
 * Persists one on/off flag as XML in RealTimeMod.xml under the application base directory. Load
 * deserializes that file when it exists; otherwise Save writes a default, enabled instance and
 * returns a fresh default.
 */
using System;
using System.IO;
using System.Xml.Serialization;

namespace RealTimeMod.Classes.Systems
{
	public class ModSettings
	{
		private static string path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RealTimeMod.xml");
		private static XmlSerializer xs = new XmlSerializer(typeof(ModSettings));
		private bool enabled;

		public ModSettings()
		{
			enabled = true;
		}

		/// <summary>
		/// XmlSerializer round-trips this public property, not the private field behind it.
		/// </summary>
		public bool ModIsEnabled
		{
			get { return enabled; }
			set { enabled = value; }
		}

		private static ModSettings Save()
		{
			ModSettings settings = new ModSettings();

			using (TextWriter writer = new StreamWriter(path))
			{
				xs.Serialize(writer, settings);
				writer.Close();
			}

			return new ModSettings();
		}

		public static ModSettings Load()
		{
			if (File.Exists(path))
			{
				ModSettings output;
				using (StreamReader reader = new StreamReader(path))
				{
					output = (ModSettings)xs.Deserialize(reader);
					reader.Close();
				}
				return output;
			}
			else
				return Save();
		}
	}
}
