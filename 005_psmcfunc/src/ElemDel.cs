using Autodesk.AutoCAD.DatabaseServices;

namespace psm_cfunc
{
    /// <summary>
    /// Entity with a mark for deletion.
    /// </summary>
    public class ElemDel
    {
        public Entity e;
        public bool del;
        public ElemDel(Entity _e)
        {
            e = _e;
            del = false;
        }
    }
}
