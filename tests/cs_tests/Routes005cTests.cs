/*
 * Each test copies the example drawing text to a uniquely named temporary file and opens it as the
 * working database. It also resets the global route list and active route, and copies the example
 * section library over the path the library is loaded from. Dispose deletes both files. One test
 * runs the command and compares the clipboard with the expected section text. The other removes
 * the library first and checks that nothing is loaded and the clipboard keeps its seed value.
 */
using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using Autodesk.AutoCAD.DatabaseServices;
using obmevel.psm_knl.psm_Kernel;
using psm_cfunc;
using Xunit;
using psm_Vars = obmevel.psm_knl.psm_Global.psm_Vars;
using static cs_tests.Drawings;

namespace cs_tests
{
    // 005 PSM_PSW_PROJ_TS, run as the runner runs it on examples/routes005c.dwg.txt: a heating route
    // whose two pipes lie in the channel section "КЛ 90-60", with the project's section library
    // examples/routes005c.psm_sec.xml in RESOURCES\psm_sec.xml of the work folder.
    [Collection("drawing")]
    public class Routes005cTests : IDisposable
    {
        readonly string file;
        /// <summary>
        /// The constructor overwrites this path and Dispose deletes it, so each test starts either
        /// with the example library or, after deleting it, with none.
        /// </summary>
        readonly string lib = new obmevel.psm_knl.Sec_Clsses.Libs().FileName;

        public Routes005cTests()
        {
            // The GUID gives every test instance its own file name, so File.Copy, which throws
            // when the target exists, never meets a leftover copy.
            file = Path.Combine(Path.GetTempPath(), "routes005c_" + Guid.NewGuid().ToString("N") + ".txt");
            File.Copy(Path.Combine(Examples, "routes005c.dwg.txt"), file);
            var db = new Database(false, true);
            db.ReadDwgFile(file, FileShare.Read, false, null);
            db.OpenDocument(file);
            // The route globals are static, so without this reset routes from an earlier test
            // would still be present.
            psm_Vars.PrTrasses = new Trasses(false);
            psm_Vars.ActiveTrassa = null;
            File.Copy(Path.Combine(Examples, "routes005c.psm_sec.xml"), lib, true);
        }

        public void Dispose()
        {
            File.Delete(lib);
            File.Delete(file);
        }

        [Fact]
        public void PSM_PSW_PROJ_TS_puts_the_library_text_of_the_routes_section_on_the_clipboard()
        {
            // Seeding "-" is what lets the second test tell that the command wrote nothing.
            Clipboard.SetText("-");
            new psm_connamds_F().comm_pasword_ts_project();
            // The regex turns a comma between two digits into a point, so "0,8" becomes "0.8" and
            // the comparison holds whatever the culture's decimal separator is.
            Assert.Equal("Прокладка  в монолитном канале с засыпкой песком внутренним разм. 0.8х1 м (наружный размер 1.05х1.4м) (1-1, 2-2) Трубы: 1Дн; (0)\r\n",
                System.Text.RegularExpressions.Regex.Replace(Clipboard.GetText(), @"(\d),(\d)", "$1.$2"));
        }

        [Fact]
        public void PSM_PSW_PROJ_TS_leaves_the_clipboard_when_the_section_is_not_in_the_library()
        {
            File.Delete(lib);
            Clipboard.SetText("-");
            new psm_connamds_F().comm_pasword_ts_project();
            Assert.Empty(psm_Vars.psm_lib.Secs);
            Assert.Equal("-", Clipboard.GetText());
        }
    }
}
