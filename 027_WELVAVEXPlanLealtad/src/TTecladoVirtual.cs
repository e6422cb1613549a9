/*
 * Starts the on-screen keyboard program osk.exe by trying three places in order: WINDIR\sysnative,
 * WINDIR\system32, then the bare file name. Each full path is checked with File.Exists. On 64-bit
 * Windows, WOW64 file system redirection is turned off around Process.Start and turned back on
 * after a successful start. A failed first or second try clears the path so that the next one
 * runs. Any other error ends in a single error message shown through TConfiguracion.
 */
using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using System.Resources;
namespace WELVAVEX.PlanLealtad
{
	public class TTecladoVirtual
	{
		/// <summary>
		/// Used only to show the error message when launching fails.
		/// </summary>
		private TConfiguracion configuracion;
		[DllImport("kernel32", EntryPoint = "Wow64DisableWow64FsRedirection")]
		private static extern bool Wow64DisableWow64FsRedirection(ref long oldvalue);
		[DllImport("kernel32", EntryPoint = "Wow64EnableWow64FsRedirection")]
		private static extern bool Wow64EnableWow64FsRedirection(ref long oldvalue);
		public TTecladoVirtual()
		{
			configuracion = new TConfiguracion();
		}
		public void StartOSK()
		{
			try
			{
				string windir = Environment.GetEnvironmentVariable("WINDIR");
				string rutaOsk = string.Empty;
				long oldvalue = 0L;
				// rutaOsk is still empty here, so the sysnative path is always tried first.
				if (rutaOsk.Equals(string.Empty))
				{
					rutaOsk = Path.Combine(Path.Combine(windir, "sysnative"), "osk.exe");
					if (!File.Exists(rutaOsk))
					{
						rutaOsk = string.Empty;
					}
					else
					{
						try
						{
							if (Environment.Is64BitOperatingSystem)
							{
								// If redirection can't be turned off, the keyboard is still
								// started with redirection left on.
								if (Wow64DisableWow64FsRedirection(ref oldvalue))
								{
									Process.Start(rutaOsk);
									Wow64EnableWow64FsRedirection(ref oldvalue);
								}
								else
								{
									Process.Start(rutaOsk);
								}
							}
							else
							{
								Process.Start(rutaOsk);
							}
						}
						catch (Exception)
						{
							// An empty path makes the system32 attempt below run.
							rutaOsk = string.Empty;
						}
					}
				}
				// Reached when sysnative has no osk.exe or starting it threw.
				if (rutaOsk.Equals(string.Empty))
				{
					rutaOsk = Path.Combine(Path.Combine(windir, "system32"), "osk.exe");
					if (!File.Exists(rutaOsk))
					{
						rutaOsk = string.Empty;
					}
					else
					{
						try
						{
							if (Environment.Is64BitOperatingSystem)
							{
								if (Wow64DisableWow64FsRedirection(ref oldvalue))
								{
									Process.Start(rutaOsk);
									Wow64EnableWow64FsRedirection(ref oldvalue);
								}
								else
								{
									Process.Start(rutaOsk);
								}
							}
							else
							{
								Process.Start(rutaOsk);
							}
						}
						catch (Exception)
						{
							rutaOsk = string.Empty;
						}
					}
				}
				if (rutaOsk.Equals(string.Empty))
				{
					// This last try has no inner catch, so its failure goes to the outer handler.
					rutaOsk = "osk.exe";
					if (Environment.Is64BitOperatingSystem)
					{
						if (Wow64DisableWow64FsRedirection(ref oldvalue))
						{
							Process.Start(rutaOsk);
							Wow64EnableWow64FsRedirection(ref oldvalue);
						}
						else
						{
							Process.Start(rutaOsk);
						}
					}
					else
					{
						Process.Start(rutaOsk);
					}
				}
			}
			catch (Exception ex)
			{
				// The exception text is appended to the message the user sees.
				configuracion.ShowMessage(MensajeTipo.Errores, "Problema al cargar teclado", "No se pudo cargar el teclado en pantalla. " + ex.Message);
			}
		}
	}
}
