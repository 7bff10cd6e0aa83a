using System;
using System.Linq;
using Dalrenix;

namespace Dalrenix.Example
{
	/// <summary>
	/// Ejemplo de uso de MgrZip: un verbo por llamada pública.
	/// </summary>
	internal static class Program
	{
		private static int Main(string[] args)
		{
			MgrZip mgr = new MgrZip();
			mgr.ProgressIni += (ref int Min, ref int Max) => Console.WriteLine("Inicio: {0} a {1}", Min, Max);
			mgr.ProgressInfo += Progress => Console.WriteLine("Progreso: {0}", Progress);
			mgr.ProgressFin += () => Console.WriteLine("Fin");

			try
			{
				switch (args.Length > 0 ? args[0] : "")
				{
					case "zip" when args.Length >= 4:
						mgr.Archs_Zip(args.Skip(3).ToArray(), args[1], bool.Parse(args[2]));
						Console.WriteLine("Creado {0}", args[1]);
						return 0;
					case "zipnvl" when args.Length >= 6:
						mgr.Archs_Zip(args.Skip(5).ToArray(), args[1], int.Parse(args[2]), bool.Parse(args[3]), args[4]);
						Console.WriteLine("Creado {0}", args[1]);
						return 0;
					case "ziparch" when args.Length == 5:
						mgr.Arch_Zip(args[1], args[2], int.Parse(args[3]), int.Parse(args[4]));
						Console.WriteLine("Creado {0}", args[1]);
						return 0;
					case "lst" when args.Length == 2:
						foreach (string nom in mgr.ArchenZip_ObtLst(args[1])) Console.WriteLine(nom);
						return 0;
					case "unzip" when args.Length == 4:
						string NomArchUnZip = null;
						Exception Err = null;
						mgr.Arch_Unzip(args[1], args[2], args[3], ref NomArchUnZip, ref Err);
						Console.WriteLine(Err != null ? "Error: " + Err.Message : "Extraído: " + (NomArchUnZip ?? "(no está en el archivo)"));
						return Err != null ? 1 : 0;
					case "extr" when args.Length == 4:
						mgr.Arch_Extr(args[1], args[2], args[3]);
						Console.WriteLine("Extraído en {0}", args[3]);
						return 0;
				}
			}
			catch (Exception ex)
			{
				Console.WriteLine("Error: {0}", ex.Message);
				return 1;
			}
			Console.WriteLine("Uso: Dalrenix.Example.exe");
			Console.WriteLine("  zip     <zip> <incluirPath> <archivo>...");
			Console.WriteLine("  zipnvl  <zip> <nivel 0-9> <incluirPath> <clave|\"\"> <archivo>...");
			Console.WriteLine("  ziparch <zip> <archivo> <nivel 0-9> <bloque>");
			Console.WriteLine("  lst     <zip>");
			Console.WriteLine("  unzip   <zip> <nombre en el zip> <carpeta destino>");
			Console.WriteLine("  extr    <zip> <clave|\"\"> <carpeta destino>");
			return 2;
		}
	}
}
