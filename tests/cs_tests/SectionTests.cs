/*
 * Checks that section strings become rows of pipes: CreateSec takes a pipe string and a gap
 * string, with '+' splitting rows. DiamsParser fills a static Diams list, which the tests read
 * right after each parse call.
 */
using psm_cfunc;
using Xunit;

namespace cs_tests
{
    // 004 obmevel: a multi-pipe section typed as text (Sec_functions, DiamsParser).
    public class SectionTests
    {
        [Fact]
        public void CreateSec_two_rows_gives_pipes_sizes_and_positions()
        {
            NetWork_Sec sec = Sec_functions.CreateSec("3x110/50+160,160R", "100,100+80");
            Assert.Equal(2, sec.RecTrubs.Count);
            Assert.Equal(3, sec.RecTrubs[0].trubs.Count);
            Assert.Equal(2, sec.RecTrubs[1].trubs.Count);
            Assert.Equal("R", sec.RecTrubs[1].aligment);
            // 530 matches the first row's three 110 pipes plus its two 100 gaps.
            Assert.Equal(530, sec.SecW());
            Assert.Equal(320, sec.SecH());
            Assert.Equal(-0.21, sec.RecTrubs[0].posPipe(0, 0), 6);
            Assert.Equal(0.185, sec.RecTrubs[1].posPipe(1, 0), 6);
        }

        [Fact]
        public void CreateSec_gaps_that_do_not_fit_the_pipes_are_dropped()
        {
            NetWork_Sec sec = Sec_functions.CreateSec("110,160,200", "50");
            Assert.All(sec.RecTrubs[0].trubs, p => Assert.Equal(0, p.offsetX));
            // 470 is 110+160+200, the pipe widths with the unused gap left out.
            Assert.Equal(470, sec.SecW());
        }

        [Fact]
        public void DiamsParser_reads_count_form_and_list_form()
        {
            Assert.True(DiamsParser.parser("3X110:5"));
            // Diams is static and replaced by each parser call, so each check must follow the call
            // it tests; the count form repeats one size into every entry.
            Assert.Equal(3, DiamsParser.Diams.Count);
            Assert.Equal(110, DiamsParser.Diams[2].Diam);
            Assert.Equal(5, DiamsParser.Diams[2].sw);

            Assert.True(DiamsParser.parser("159:6:250 273"));
            Assert.Equal(2, DiamsParser.Diams.Count);
            Assert.Equal(250, DiamsParser.Diams[0].DaimIzol);
            Assert.Equal(273, DiamsParser.Diams[1].Diam);
        }
    }
}
