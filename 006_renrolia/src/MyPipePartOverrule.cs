/*
 * Draws profile view parts through a drawable overrule and, for a pipe shown in profile views,
 * builds radius-1 circles at the midpoint of its endpoints, one per live view. WorldDraw reads the
 * pipe and its views in an open-close transaction, then defers a count message and the hand-off of
 * the circle list to acad_Func.add_Ents until the Idle event. The fl_add flag is the only state
 * kept between calls.
 */
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.DatabaseServices;
using System.Collections.Generic;
using System.Windows.Forms;
using System;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.Runtime;

namespace renrolia
{
    /// <summary>
    /// Overrides drawing of profile view parts; marker circles are added to the drawing, once the host
    /// is idle, only from the first draw call that yields any, after which fl_add blocks further additions.
    /// </summary>
    internal class MyPipePartOverrule : DrawableOverrule
    {
        /// <summary>
        /// One flag for the whole overrule, not one per part; it is set only when a call collected
        /// a circle, and nothing here resets it.
        /// </summary>
        public bool fl_add = false;

        public override bool WorldDraw(Drawable drawable, WorldDraw wd)
        {
            // Base graphics are drawn first; that result is returned only for drawables that are
            // not profile view parts.
            bool baseDraw = base.WorldDraw(drawable, wd);
            ProfileViewPart profilePart = drawable as ProfileViewPart;
            if (profilePart == null) return baseDraw;

            List<Entity> ents1 = new List<Entity>();
            int i = 0;
            int j = 0;
            
            
            // Other model parts leave the list empty and j at 0, yet an Idle handler is still
            // queued while fl_add is false.
            if (profilePart.ModelPartId.ObjectClass == RXObject.GetClass(typeof (Pipe)))
            {
                j++;
                var pipeId = profilePart.ModelPartId;
                using (var tr = pipeId.Database.TransactionManager.StartOpenCloseTransaction())
                {
                    var pipe = tr.GetObject(profilePart.ModelPartId, OpenMode.ForRead) as Pipe;

                    foreach (ObjectId profileViewId in pipe.GetProfileViewsDisplayingMe())
                    {
                        i++;
                        if (profileViewId.IsValid && !profileViewId.IsErased &&
                            !profileViewId.IsEffectivelyErased)
                        {
                            var profView = tr.GetObject(profileViewId, OpenMode.ForRead) as ProfileView;
                            var alignment2 = tr.GetObject(profView.AlignmentId, OpenMode.ForRead) as Alignment;
                           
                            // Min plus half the absolute difference is the midpoint: start (10,4)
                            // and end (2,8) give x1 2, y1 4, wdth 4, height 2, so pnt1 is (6,6).
                            double x1 = Math.Min(pipe.StartPoint.X, pipe.EndPoint.X);
                            double y1 = Math.Min(pipe.StartPoint.Y, pipe.EndPoint.Y);
                            double wdth = Math.Abs(pipe.StartPoint.X - pipe.EndPoint.X)/2;
                            double height = Math.Abs(pipe.StartPoint.Y - pipe.EndPoint.Y) / 2;
                            Point2d pnt1 = new Point2d(x1+wdth, y1+height);
                          

                            try
                            {
                                
                                if (!fl_add)
                                {
                                    
                                    // A pipe shown in two views yields two circles at the same
                                    // point.
                                    Circle circ = new Circle(new Point3d(pnt1.X, pnt1.Y, 0), new Vector3d(0, 0, 1), 1);
                                    ents1.Add(circ);
                                }
                            }
                            catch
                            {
                                ;
                            }

                        }

                    }
                }
            }
            // The message shows only before the first addition; i counts views, j counts pipes.
            // Message and addition wait until the host is idle: a draw callback may neither show a
            // modal dialog nor change the database.
            if(!fl_add)
            {
                EventHandler idle = null;
                // Removing itself first makes the handler run once; as a closure it reads i, j and
                // ents1 as they stand when Idle fires.
                idle = (s, e) =>
                {
                    Autodesk.AutoCAD.ApplicationServices.Application.Idle -= idle;
                    System.Windows.Forms.MessageBox.Show("Count v = " + i.ToString() + " count p = " + j.ToString());
                    acad_Func.add_Ents(ents1, "");
                };
                Autodesk.AutoCAD.ApplicationServices.Application.Idle += idle;
            }
            
            // The flag is set after queuing, so this call's circles are still handed over.
            if (ents1.Count > 0)
                fl_add = true;

            // Profile view parts report true whatever the base call returned.
            return true;
        }
    }
}
