using System;
using System.Collections.Generic;
using System.IO;
using ICSharpCode.SharpZipLib.Zip;
using ICSharpCode.SharpZipLib.Checksum;
using ICSharpCode.SharpZipLib.Core;

namespace Dalrenix
{
	/// <summary>
	/// Contiene procedimientos y funciones para comprimir
	/// y descomprimir archivos zip.
	/// </summary>
	public class MgrZip
	{
		public delegate void ProgressFinEventHandler();
		public delegate void ProgressInfoEventHandler(byte Progress);
		public delegate void ProgressIniEventHandler(ref int Min, ref int Max);

		/// <summary>
		/// Informa en modo ProgressBar los datos máximos y mínimos
		/// de dicho control cuando inicia el proceso Unzip.
		/// </summary>
		public event ProgressIniEventHandler ProgressIni;
		/// <summary>
		/// Informa por número de instrucción el desarrollo de 
		/// la descompresión.
		/// </summary>
		public event ProgressInfoEventHandler ProgressInfo;
		/// <summary>
		/// Informa que el proceso ha finalizado.
		/// </summary>
		public event ProgressFinEventHandler ProgressFin;
		/// <summary>
		/// Extrae un archivo contenido en un archivo zip.
		/// </summary>
		/// <param name="ArchZip">
		/// Ruta completa del archivo que encapsula por lotes x de archivos
		/// comprimidos.
		/// </param>
		/// <param name="ArchenZip">Archivo a descomprimir</param>
		/// <param name="PthDst">Ruta de descompresión</param>
		/// <param name="NomArchUnZip">
		/// Ruta completa del archivo que resulta de la operación.
		/// </param>
		/// <param name="Err">Objeto Err de error.</param>
		public void Arch_Unzip(string ArchZip, string ArchenZip, string PthDst, ref string NomArchUnZip, ref Exception Err)
		{
			Err = null;

			bool bol;
			byte Progress;
			string Name;
			long Length;
			int i;
			ZipEntry e;
			ZipInputStream ZipStream = new ZipInputStream(File.OpenRead(ArchZip));

			Progress = 0;
			Length = new FileInfo(ArchZip).Length;

			byte[] buffer;
			FileStream fs = null;

			try
			{
				if (ProgressIni != null)
				{
					int Min = 0;
					// The archive's byte length is reported as the maximum, while ProgressInfo below
					// sends an entry count, so the bar's scale and its values use different units. The
					// checked cast throws OverflowException for archives over int.MaxValue bytes.
					int Max = checked((int)Length);
					ProgressIni(ref Min, ref Max);
				}
				ProgressInfo?.Invoke(Progress);
				while (true)
				{
					e = ZipStream.GetNextEntry();
					if (e == null) break;
					Name = My.MyProject.Computer.FileSystem.GetName(e.Name);
					// Names are compared exactly and case-sensitively against the full entry path,
					// including any folder part, but the file is written under its bare name only.
					// Only the first match is extracted.
					if (e.Name == ArchenZip && !e.IsDirectory)
					{
						NomArchUnZip = My.MyProject.Computer.FileSystem.CombinePath(PthDst, Name);
						if (File.Exists(NomArchUnZip))
						{
							// If the existing file cannot be deleted, the error is kept in Err and the
							// loop still ends at the break below without writing anything.
							try
							{
								File.Delete(NomArchUnZip);
								bol = true;
							}
							catch (Exception Err2)
							{
								Err = Err2;
								bol = false;
							}
						}
						else
						{
							bol = true;
						}
						if (bol)
						{
							fs = null;
							// The read size stays at the last count returned, so after a short read
							// later reads ask for fewer bytes; the loop ends only when a read returns
							// zero.
							i = 2048;
							try
							{
								fs = File.Create(NomArchUnZip);
							}
							catch (Exception Err2)
							{
								Err = Err2;
								break;
							}
							buffer = new byte[2049];
							while (true)
							{
								i = ZipStream.Read(buffer, 0, i);
								if (i > 0) fs.Write(buffer, 0, i); else break;
							}
							fs.Close();
							fs.Dispose();
						}
						break;
					}
					else
					{
						ProgressInfo?.Invoke(Progress);
						// Progress is a byte and wraps to 0 after 255 skipped entries.
						Progress++;
					}
				}
			}
			finally
			{
				fs?.Dispose();
				ZipStream.Close();
				ZipStream.Dispose();
			}

			ProgressFin?.Invoke();
		}
		/// <summary>
		/// Compración zip de archivos.
		/// </summary>
		/// <param name="NomArchZipd">
		/// Ruta completa del archivo que encapsula por lotes x de archivos
		/// comprimidos.
		/// </param>
		/// <param name="NomArchToZip">Archivo a comprimir</param>
		/// <param name="nCompressionLevel">Nivel de compresión</param>
		/// <param name="nBlockSize">Tamaño de bloque de compresión</param>
		public void Arch_Zip(string NomArchZipd, string NomArchToZip, int nCompressionLevel, int nBlockSize)
		{
			if (!File.Exists(NomArchToZip)) throw new FileNotFoundException("El archivo " + NomArchToZip + " no puede ser encomtrado. Operación abortada.");

			FileStream sMB;
			FileStream ZipFile;
			ZipOutputStream objZipFile;
			ZipEntry ObjZipEntry;
			byte[] data;
			int bytesProcessed;
			int bytesRead;

			sMB = new FileStream(NomArchToZip, FileMode.Open, FileAccess.Read);
			try
			{
				ZipFile = File.Create(NomArchZipd);

				objZipFile = new ZipOutputStream(ZipFile);
				// The entry is always named "ZippedFile", whatever the source file's name. The level
				// set after PutNextEntry applies from this entry on.
				ObjZipEntry = new ZipEntry("ZippedFile");
				objZipFile.PutNextEntry(ObjZipEntry);
				objZipFile.SetLevel(nCompressionLevel);

				// One extra byte beyond nBlockSize; every read asks for the full buffer length.
				data = new byte[nBlockSize + 1];
				bytesProcessed = sMB.Read(data, 0, data.Length);
				objZipFile.Write(data, 0, bytesProcessed);
				// Ends once the bytes read reach the length seen at each check; a file that is
				// still growing is read until it stops growing.
				while (bytesProcessed < sMB.Length)
				{
					bytesRead = sMB.Read(data, 0, data.Length);
					objZipFile.Write(data, 0, bytesRead);
					bytesProcessed = bytesProcessed + bytesRead;
				}

				objZipFile.Finish();
				objZipFile.Close();
			}
			finally
			{
				sMB.Close();
			}
		}
		/// <summary>
		/// Compración zip de archivos.
		/// </summary>
		/// <param name="NomArchs">Collección de Archivos a comprimir</param>
		/// <param name="NomArchZip">
		/// Ruta completa del archivo que encapsula por lotes x de archivos
		/// comprimidos.
		/// </param>
		public void Archs_Zip(string[] NomArchs, string NomArchZip, bool IncluirPath = true)
		{
			Crc32 Crc32 = new Crc32();
			FileStream objfsNewFile = null;
			ZipOutputStream objZipOutputStream = new ZipOutputStream(File.Create(NomArchZip));
			try
			{
				objZipOutputStream.SetLevel(7);
				byte Progress = 0;
				// Last index, not count: with 5 files it is 4 and progress runs 0, 25, 50, 75, 100. An
				// empty array wraps to 255 and nothing is reported; more than 256 files also wraps.
				byte numFilesToCompress = (byte)(NomArchs.Length - 1);

				string NomArchSn;
				string NomDir;
				byte[] lstData;
				ZipEntry objZipEntry;
				foreach (string NomArch in NomArchs)
				{
					objfsNewFile = File.OpenRead(NomArch);
					// The whole file is held in memory, so a file over the largest array size fails
					// here, and a single Read call may return fewer bytes than requested.
					lstData = new byte[objfsNewFile.Length];
					objfsNewFile.Read(lstData, 0, lstData.Length);
					NomArchSn = My.MyProject.Computer.FileSystem.GetName(NomArch);
					NomDir = My.MyProject.Computer.FileSystem.GetParentPath(NomArch);
					if (IncluirPath)
					{
						// With IncluirPath only the immediate parent folder is kept, so "C:\a\b\x.txt"
						// is stored as "b/x.txt"; two files with the same parent name and file name
						// give duplicate entries.
						if (NomDir.LastIndexOf(Path.DirectorySeparatorChar) != -1)
						{
							NomDir = NomDir.Substring(NomDir.LastIndexOf(Path.DirectorySeparatorChar) + 1);
							NomArchSn = NomDir + "/" + NomArchSn;
						}
					}
					NomArchSn = ZipEntry.CleanName(NomArchSn);
					objZipEntry = new ZipEntry(NomArchSn);
					objZipEntry.DateTime = DateTime.Now;
					objZipEntry.Size = objfsNewFile.Length;
					objfsNewFile.Close();

					Crc32.Reset();
					// Size and CRC are set before PutNextEntry so the entry header already holds them.
					Crc32.Update(lstData);
					objZipEntry.Crc = Crc32.Value;

					objZipOutputStream.PutNextEntry(objZipEntry);
					objZipOutputStream.Write(lstData, 0, lstData.Length);
					ProgressInfo?.Invoke(numFilesToCompress == 0 ? (byte)100 : (byte)Math.Round((Progress * 100) / (double)numFilesToCompress));
					Progress++;
				}

				objZipOutputStream.Finish();
			}
			finally
			{
				objfsNewFile?.Close();
				objZipOutputStream.Close();
			}

			ProgressFin?.Invoke();
		}
		/// <summary>
		/// Compración zip de archivos.
		/// </summary>
		/// <param name="NomArchs">
		/// Colección de Archivos a comprimir
		/// </param>
		/// <param name="Nvl">
		/// Nivel [0..9] de compresión
		/// 0:	No compresión
		/// 9:	Mayor nivel de compresión
		/// </param>
		/// <param name="NomArchZip">
		/// Ruta completa del archivo que encapsula por lotes x de archivos
		/// comprimidos.
		/// </param>
		public void Archs_Zip(string[] NomArchs, string NomArchZip, int Nvl, bool IncluirPath = true, string Psw = null)
		{
			FileStream objfsNewFile = null;
			ZipOutputStream ZipStream = new ZipOutputStream(File.Create(NomArchZip));
			try
			{
				ZipStream.SetLevel(Nvl);
				// A null or empty password writes the archive without encryption.
				if (!string.IsNullOrEmpty(Psw))
				{
					ZipStream.Password = Psw;
				}

				byte Progress = 0;
				byte numFilesToCompress = (byte)(NomArchs.Length - 1);

				string NomArchSn;
				string NomDir;
				byte[] lstData;
				ZipEntry objZipEntry;
				foreach (string NomArch in NomArchs)
				{
					objfsNewFile = File.OpenRead(NomArch);
					lstData = new byte[objfsNewFile.Length];
					objfsNewFile.Read(lstData, 0, lstData.Length);

					NomArchSn = My.MyProject.Computer.FileSystem.GetName(NomArch);
					NomDir = My.MyProject.Computer.FileSystem.GetParentPath(NomArch);
					if (IncluirPath)
					{
						if (NomDir.LastIndexOf(Path.DirectorySeparatorChar) != -1)
						{
							NomDir = NomDir.Substring(NomDir.LastIndexOf(Path.DirectorySeparatorChar) + 1);
							NomArchSn = NomDir + "/" + NomArchSn;
						}
					}

					NomArchSn = ZipEntry.CleanName(NomArchSn);
					objZipEntry = new ZipEntry(NomArchSn);
					objZipEntry.DateTime = DateTime.Now;
					objZipEntry.Size = objfsNewFile.Length;
					objfsNewFile.Close();

					ZipStream.PutNextEntry(objZipEntry);
					ZipStream.Write(lstData, 0, lstData.Length);
					ProgressInfo?.Invoke(numFilesToCompress == 0 ? (byte)100 : (byte)Math.Round((Progress * 100) / (double)numFilesToCompress));
					Progress++;
				}

				ZipStream.Finish();
			}
			finally
			{
				objfsNewFile?.Close();
				ZipStream.Close();
			}

			ProgressFin?.Invoke();
		}
		/// <summary>
		/// Devuelve los nombres de todos los archvos que componen el archivo
		/// Zip analizado.
		/// </summary>
		/// <param name="ArchivoZip">Ruta del archivo a analizar.</param>
		/// <returns>
		/// Colección de nombres que conforman el archivo Zip.
		/// </returns>
		public List<string> ArchenZip_ObtLst(string ArchivoZip)
		{
			ZipEntry entry;
			string nom;
			int Progress = 0;
			List<string> lst = new List<string>();

			ZipInputStream inputStream = new ZipInputStream(File.OpenRead(ArchivoZip));
			try
			{
				while (true)
				{
					entry = inputStream.GetNextEntry();
					if (entry == null) break;
					nom = My.MyProject.Computer.FileSystem.GetName(entry.Name);
					if (!entry.IsDirectory) lst.Add(nom);
					// Every entry, including directories, advances the count, and the byte cast wraps
					// after 255.
					ProgressInfo?.Invoke((byte)Progress);
					Progress++;
				}
			}
			finally
			{
				inputStream.Close();
			}

			return lst;
		}

		public void Arch_Extr(string ArchZip, string Psw, string FldrDst)
		{
			ZipFile objZipFile = null;
			FileStream fileStream;
			byte[] buffer;
			string directoryName;
			string pathToZipEntry;
			string fullZipToPath;
			string fullFldrDst;
			Stream zipStream;

			try
			{
				fileStream = File.OpenRead(ArchZip);
				objZipFile = new ZipFile(fileStream);

				if (!string.IsNullOrEmpty(Psw))
				{
					objZipFile.Password = Psw;
				}

				// An empty or null destination means the current directory. The trailing separator
				// makes the prefix test below match only paths inside this folder, so a sibling
				// such as "out2" does not pass as inside "out".
				fullFldrDst = Path.GetFullPath(string.IsNullOrEmpty(FldrDst) ? "." : FldrDst);
				if (!fullFldrDst.EndsWith(Path.DirectorySeparatorChar.ToString()))
				{
					fullFldrDst += Path.DirectorySeparatorChar;
				}

				foreach (ZipEntry zipEntry in objZipFile)
				{
					if (!zipEntry.IsFile)
					{
						continue;
					}
					pathToZipEntry = zipEntry.Name;
					fullZipToPath = Path.GetFullPath(Path.Combine(fullFldrDst, pathToZipEntry));
					// Entries whose resolved path leaves the destination, for example through
					// "..\" segments or a rooted name, are skipped without error instead of being
					// written.
					if (!fullZipToPath.StartsWith(fullFldrDst, StringComparison.OrdinalIgnoreCase))
					{
						continue;
					}
					buffer = new byte[4096];
					zipStream = objZipFile.GetInputStream(zipEntry);
					directoryName = Path.GetDirectoryName(fullZipToPath);

					if (directoryName.Length > 0)
					{
						Directory.CreateDirectory(directoryName);
					}

					using (FileStream outputStream = File.Create(fullZipToPath))
					{
						StreamUtils.Copy(zipStream, outputStream, buffer);
					}
				}
			}
			finally
			{
				if (objZipFile != null)
				{
					// Setting ownership just before closing makes Close also close the file stream
					// opened above.
					objZipFile.IsStreamOwner = true;
					objZipFile.Close();
				}
			}
		}
	}
}
