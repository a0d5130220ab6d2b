/*
 * Holds a mutable pair of integer coordinates and checks whether they equal a given x and y.
 */
namespace psm_cfunc
{
    public class index2d
    {

        public int x { get; set; }
        public int y { get; set; }

        public index2d(int _x, int _y)
        {
            x = _x;
            y = _y;
        }
        public bool isEqual(int px, int py)
        {
            return x == px && y == py;
        }
    }


}
