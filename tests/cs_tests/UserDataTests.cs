/*
 * Saves a user record to a temp file and reads it back through the static function class, then
 * round-trips cp1251 text through the gzip string extension.
 */
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Text;
using psm_u_data;
using Xunit;

namespace cs_tests
{
    // 007 psm_u_data: the user record and the gzip text helpers.
    public class UserDataTests
    {
        [Fact]
        public void User_record_saved_is_read_back_as_current_user()
        {
            // A fixed name in the temp folder, so each run overwrites the file left by the last
            // one.
            string fn = Path.Combine(Path.GetTempPath(), "psm_user_test.bin");
            var u = new psm_user_lic(42, "ИП", "Пе", "demo");
            u.typecomm.Add("Водопровод");
            u.typecomm.Add("Канализация");
            u.save(fn);
            // a shorter record over a longer one must not leave the old tail behind
            var u2 = new psm_user_lic(7, "ИП", "Пе", "demo");
            u2.typecomm.Add("Водопровод");
            u2.save(fn);

            // GET_CURRENT_USER runs first; the checks after it read the record it loaded from fn.
            function.GET_CURRENT_USER(fn);
            Assert.Equal(7, function.LOAD_USER_ID());
            Assert.Equal("Пе", function.CurrentUser.name);
            var list = new List<string>();
            // With true, the list gets a placeholder entry ahead of the saved types, as the
            // expected array shows.
            function.LOAD_TYPECOMM(ref list, true);
            Assert.Equal(new[] { "(не установлен)", "Водопровод" }, list);
        }

        [Fact]
        public void GZipCompress_round_trips_cp1251_text()
        {
            Encoding enc = Encoding.GetEncoding(1251);
            // 500 repeated characters make the text compressible, so the packed string can come
            // out shorter than the input.
            string s = "<Trassa name=\"Трасса №1\">" + new string('ж', 500) + "</Trassa>";
            string packed = s.GZipCompress(CompressionMode.Compress, enc);
            Assert.True(packed.Length < s.Length);
            Assert.Equal(s, packed.GZipCompress(CompressionMode.Decompress, enc));
        }
    }
}
