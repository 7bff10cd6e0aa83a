using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ICSharpCode.SharpZipLib.Zip;
using Xunit;

namespace Dalrenix.Tests
{
	public class MgrZipTests : IDisposable
	{
		private readonly string dir = Path.Combine(Path.GetTempPath(), "MgrZipTests_" + Guid.NewGuid().ToString("N"));
		private readonly MgrZip mgr = new MgrZip();

		public MgrZipTests()
		{
			Directory.CreateDirectory(Path.Combine(dir, "b"));
			File.WriteAllText(Path.Combine(dir, "b", "x.txt"), "equis");
			File.WriteAllText(Path.Combine(dir, "y.txt"), "ye");
		}

		public void Dispose()
		{
			Directory.Delete(dir, true);
		}

		private string P(params string[] parts)
		{
			return Path.Combine(new[] { dir }.Concat(parts).ToArray());
		}

		private static List<string> Entries(string zip)
		{
			using (ZipFile zf = new ZipFile(zip))
			{
				return zf.Cast<ZipEntry>().Select(e => e.Name).ToList();
			}
		}

		[Theory]
		[InlineData(true)]
		[InlineData(false)]
		public void Archs_Zip_keeps_the_parent_folder_only_with_IncluirPath(bool incluirPath)
		{
			List<byte> progress = new List<byte>();
			bool fin = false;
			mgr.ProgressInfo += p => progress.Add(p);
			mgr.ProgressFin += () => fin = true;

			mgr.Archs_Zip(new[] { P("b", "x.txt"), P("y.txt") }, P("a.zip"), incluirPath);

			Assert.Equal(incluirPath ? new[] { "b/x.txt", Path.GetFileName(dir) + "/y.txt" } : new[] { "x.txt", "y.txt" }, Entries(P("a.zip")));
			using (ZipFile zf = new ZipFile(P("a.zip")))
			{
				Assert.True(zf.TestArchive(true));
			}
			Assert.Equal(new byte[] { 0, 100 }, progress);
			Assert.True(fin);
		}

		[Fact]
		public void Archs_Zip_with_a_password_encrypts_and_Arch_Extr_reads_it_with_the_password()
		{
			mgr.Archs_Zip(new[] { P("b", "x.txt"), P("y.txt") }, P("p.zip"), 9, false, "clave");

			using (ZipFile zf = new ZipFile(P("p.zip")))
			{
				Assert.All(zf.Cast<ZipEntry>(), e => Assert.True(e.IsCrypted));
			}
			Assert.ThrowsAny<Exception>(() => mgr.Arch_Extr(P("p.zip"), null, P("sin")));
			mgr.Arch_Extr(P("p.zip"), "clave", P("out"));
			Assert.Equal("equis", File.ReadAllText(P("out", "x.txt")));
			Assert.Equal("ye", File.ReadAllText(P("out", "y.txt")));
		}

		[Fact]
		public void Arch_Zip_stores_one_file_as_ZippedFile_and_throws_for_a_missing_file()
		{
			mgr.Arch_Zip(P("z.zip"), P("y.txt"), 6, 1);

			Assert.Equal(new[] { "ZippedFile" }, mgr.ArchenZip_ObtLst(P("z.zip")));
			mgr.Arch_Extr(P("z.zip"), null, P("out"));
			Assert.Equal("ye", File.ReadAllText(P("out", "ZippedFile")));
			Assert.Throws<FileNotFoundException>(() => mgr.Arch_Zip(P("n.zip"), P("nada.txt"), 6, 2048));
		}

		[Fact]
		public void ArchenZip_ObtLst_gives_the_bare_file_names()
		{
			mgr.Archs_Zip(new[] { P("b", "x.txt"), P("y.txt") }, P("a.zip"), true);

			Assert.Equal(new[] { "x.txt", "y.txt" }, mgr.ArchenZip_ObtLst(P("a.zip")));
		}

		[Fact]
		public void Arch_Unzip_writes_only_the_named_entry_and_reports_errors_in_Err()
		{
			mgr.Archs_Zip(new[] { P("b", "x.txt"), P("y.txt") }, P("a.zip"), false);
			Directory.CreateDirectory(P("out"));
			int min = -1, max = -1;
			mgr.ProgressIni += (ref int Min, ref int Max) => { min = Min; max = Max; };
			string nom = null;
			Exception err = null;

			mgr.Arch_Unzip(P("a.zip"), "y.txt", P("out"), ref nom, ref err);
			Assert.Null(err);
			Assert.Equal(P("out", "y.txt"), nom);
			Assert.Equal("ye", File.ReadAllText(nom));
			Assert.Equal(new[] { nom }, Directory.GetFiles(P("out")));
			Assert.Equal(0, min);
			Assert.Equal(new FileInfo(P("a.zip")).Length, max);

			string absent = null;
			mgr.Arch_Unzip(P("a.zip"), "nada.txt", P("out"), ref absent, ref err);
			Assert.Null(absent);
			Assert.Equal(new[] { nom }, Directory.GetFiles(P("out")));

			mgr.Arch_Unzip(P("a.zip"), "y.txt", P("no", "existe"), ref absent, ref err);
			Assert.IsAssignableFrom<IOException>(err);
		}

		[Fact]
		public void Arch_Extr_extracts_every_file_and_skips_entries_that_leave_the_folder()
		{
			using (ZipOutputStream zs = new ZipOutputStream(File.Create(P("m.zip"))))
			{
				foreach (string name in new[] { "../fuera.txt", "c/dentro.txt" })
				{
					zs.PutNextEntry(new ZipEntry(name));
					zs.Write(new byte[] { 65 }, 0, 1);
				}
			}

			mgr.Arch_Extr(P("m.zip"), "", P("out"));

			Assert.Equal("A", File.ReadAllText(P("out", "c", "dentro.txt")));
			Assert.False(File.Exists(P("fuera.txt")));
		}
	}
}
