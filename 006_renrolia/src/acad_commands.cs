/*
 * Marks crossings between two groups of pipes and supplies the pick helper get_ent. The plan
 * command splits pipes by network name and tests every cross-group pair with cross_ent_pnt. For
 * each crossing it builds a small circle and a CreateML multileader labelled with the second
 * group's network name, then adds all of them in one batch at the end.
 */
using System;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.AutoCAD.PlottingServices;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.GraphicsInterface;
using System.Collections.Generic;
using Autodesk.AutoCAD.Windows;

namespace renrolia
{
    partial class acad_commands
    {

        [CommandMethod("PSM_CIVIL_PERES_PLAN")]
        public void COMM_CIVIL_PERES_MLEADER_CROSS_PIPE()
        {
            var allPipes = get_pipes(false);
            var PipesSuse = new List<Pipe>();
            var PipesLitAp = new List<Pipe>();

            for (int i = 0; i < allPipes.Count; i++)
            {
                var p = allPipes[i];
                // Pipes whose network name contains "К2_ОС" go to PipesSuse, and all others go to
                // PipesLitAp. Only pairs with one pipe from each list are tested, so pipes in the
                // same list are never checked against each other, and the work grows as the
                // product of the two counts.
                if (p.NetworkName.IndexOf("К2_ОС") != -1) PipesSuse.Add(p); else PipesLitAp.Add(p);
            }
            allPipes.Clear();
            var ents = new List<Entity>();
            foreach (var pSuse in PipesSuse)
            {
                foreach (var pLitAp in PipesLitAp)
                {
                    Point3d cp = new Point3d(0, 0, 0);
                    if (acad_Func.cross_ent_pnt(pSuse, pLitAp, ref cp))
                    {
                        Circle cr = new Circle();
                        // ColorIndex 1 is red in the AutoCAD colour index, and the 0.25-radius
                        // circle is centred on the crossing point.
                        cr.Center = cp; cr.Radius = .25; cr.ColorIndex = 1;

                        ents.Add(cr);
                        var ent = CreateML(pLitAp.NetworkName, 0, cp);
                        if (ent != null) ents.Add(ent);
                    }
                }
            }

            acad_Func.add_Ents(ents, "");

        }
        /// <summary>
        /// Builds an MText multileader that is not yet in the database, so the caller must add it.
        /// The text, 5 wide and 1.5 high, sits 1 unit right of and 1 unit below pos. Both the text
        /// and the leader point are placed at Z = 0 whatever pos.Z is.
        /// </summary>
        public MLeader CreateML(string txt, double h, Point3d pos)
        {
            MLeader ml1 = new MLeader();
            ml1.SetDatabaseDefaults();
            ml1.ContentType = ContentType.MTextContent;
            MText mt = new MText();
            mt.SetDatabaseDefaults();
            mt.Width = 5;
            mt.TextHeight = 1.5;
            mt.Contents = txt;
            mt.Location = new Point3d(pos.X + 1, pos.Y - 1, 0);
            ml1.MText = mt;
            ml1.LandingGap = .2;
            ml1.AddLeaderLine(new Point3d(pos.X, pos.Y, 0));
            return ml1;
        }

        /// <summary>
        /// Prompts in the active document and returns the picked entity's id, with ret true and ent
        /// set on success. Any exception while prompting or opening, such as opening the id of a
        /// cancelled prompt, is swallowed: ret stays false, ent stays null, and the default
        /// ObjectId is returned.
        /// </summary>
        public static ObjectId get_ent(string msg, out bool ret, out Entity ent)
        {
            ret = false;
            ObjectId id = new ObjectId();
            Database db = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database;
            ent = null;
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                try
                {
                    PromptEntityOptions opt = new PromptEntityOptions("\n" + msg);
                    PromptEntityResult per = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor.GetEntity(opt);
                    Entity e = tr.GetObject(per.ObjectId, OpenMode.ForRead) as Entity;
                    id = e.ObjectId;
                    ent = e;
                    tr.Commit();
                    ret = true;
                }
                catch { }
            }
            return id;
        }

    }
}
