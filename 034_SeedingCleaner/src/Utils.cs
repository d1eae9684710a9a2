/*
 * Checks for a saved session before work proceeds, warning the user and ending the process when a
 * product's session file is missing or under 2000 bytes; also gives Euclidean distances between
 * points.
 */
using System;
using System.IO;
using System.Windows.Forms;
using AGK_Translation_Loader;
using DotSpatial.Topology;

namespace Seeding_Cleaner
{
	internal class Utils
	{
		public static void ChecaLogin(string produto)
		{
			try
			{
				var def = false;
				// An empty product counts as AgroCAD; any other unlisted product keeps def false,
				// so the warning and exit follow.
				if (produto == "" | produto == "/AGROCAD")
				{
					var AGK_Files0_Session = @"C:\Teltano\AgroCAD\Config\session.agk".Replace('\\', Path.DirectorySeparatorChar);
					if (!File.Exists(AGK_Files0_Session))
					{
						def = false;
					}
					else
					{
						var fsize = new FileInfo(AGK_Files0_Session).Length;
						// A 1999-byte file counts as logged out, a 2000-byte file as logged in.
						if (fsize < 2000)
							def = false;
						else
							def = true;
					}
				}
				else if (produto == "/4AGRI")
				{
					var AGK_Files1_Session = @"C:\Teltano\4Agri\Config\session.agk".Replace('\\', Path.DirectorySeparatorChar);
					if (!File.Exists(AGK_Files1_Session))
					{
						def = false;
					}
					else
					{
						var fsize = new FileInfo(AGK_Files1_Session).Length;
						if (fsize < 2000)
							def = false;
						else
							def = true;
					}
				}

				if (!def)
				{
					MessageBox.Show(I18n.TXT("@DESLOGADO"), "AgroCAD / 4Agri", MessageBoxButtons.OK,
						MessageBoxIcon.Warning);
					Exit();
				}
			}
			catch (Exception)
			{
			}
		}

		internal static void Exit()
		{
			// Application.Exit is used only while a message loop runs; otherwise the process ends
			// directly with exit code 1.
			if (Application.MessageLoop)
				Application.Exit();
			else
				Environment.Exit(1);
		}

		public static double Distance(Coordinate P1, Coordinate P2)
		{
			double x1 = P1.X;
			double y1 = P1.Y;
			double x2 = P2.X;
			double y2 = P2.Y;

			// Example: (0,0) to (3,4) gives sqrt(9+16) = 5.
			return (Math.Sqrt((x1 - x2) * (x1 - x2) + (y1 - y2) * (y1 - y2)));
		}

		public static double Distance(double x1, double y1, double x2, double y2)
		{
			return (Math.Sqrt((x1 - x2) * (x1 - x2) + (y1 - y2) * (y1 - y2)));
		}
	}
}
