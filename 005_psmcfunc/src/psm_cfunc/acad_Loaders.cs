/*
 * Keeps a static list of loader file paths in step with a LOADERS record store in the active
 * drawing's database. acad_Load fills Names from that store and shares the list with a global
 * setting. acad_Save empties the store, optionally renames a path fragment in Names, then writes
 * the matching entries back. acad_Clear and acad_Save write nothing to the drawing when no
 * document is active.
 */
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
namespace psm_cfunc
{
    public static class acad_Loaders
    {
        public static List<string> Names = new List<string>();
        public static List<string> xmlNamesR = new List<string>();
        public static List<string> xmlNamesB = new List<string>();

        public static void acad_Clear()
        {
            Document acDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            if (acDoc == null) return;
            Database acCurDb = acDoc.Database;

            string Reg = "LOADERS";
            // The lock covers both calls, so the dictionary step and the clear run as one locked
            // edit.
            using (DocumentLock acLckDoc = acDoc.LockDocument())
            {
                dwg_loader.acadnet_add_dict(Reg, acCurDb);
                dwg_loader.acadnet_Xrecord_Clear(Reg, acCurDb, acDoc, -1);
            }
        }
        public static void acad_Save(string OldName, string NewName) 
        {
            // Records are keyed by list index, so clearing first drops keys left over from a
            // longer earlier list.
            acad_Clear();

            try
            {
                // The single | evaluates both Trim calls, so a null on either side throws and the
                // catch leaves Names unrenamed.
                if (OldName.Trim() != "" | NewName.Trim() != "")
                {
                    if (OldName.Trim() != NewName.Trim())
                    {
                        for (int i = 0; i <= Names.Count - 1; i++)
                        {
                            // Replace works on substrings, so every occurrence of OldName inside a
                            // path changes, not only whole names.
                            if ((Names[i] != ""))
                                Names[i] = Names[i].Replace(OldName, NewName);
                        }
                    }
                }
            }
            catch { };

            Document acDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            if (acDoc == null)
                return;
            Database acCurDb = acDoc.Database;
            string Reg = "LOADERS";
            using (DocumentLock acLckDoc = acDoc.LockDocument())
            {

                // Only the nine listed extensions are written, and each keeps its own index: for
                // ["a.opsm","b.txt","c.tsur"] keys "0" and "2" are set and "1" is not.
                for (int i = 0; i <= Names.Count - 1; i++)
                {

                    if (global::psm_sys.isFileType(Names[i], ".opsm")) dwg_loader.acadnet_Xrecord_Set_String(Reg, i.ToString(), Names[i], acCurDb, false);
                    if (global::psm_sys.isFileType(Names[i], ".rpsm")) dwg_loader.acadnet_Xrecord_Set_String(Reg, i.ToString(), Names[i], acCurDb, false);
                    if (global::psm_sys.isFileType(Names[i], ".tpsm")) dwg_loader.acadnet_Xrecord_Set_String(Reg, i.ToString(), Names[i], acCurDb, false);
                    if (global::psm_sys.isFileType(Names[i], ".cpsm")) dwg_loader.acadnet_Xrecord_Set_String(Reg, i.ToString(), Names[i], acCurDb, false);
                    if (global::psm_sys.isFileType(Names[i], ".ppsm")) dwg_loader.acadnet_Xrecord_Set_String(Reg, i.ToString(), Names[i], acCurDb, false);
                    if (global::psm_sys.isFileType(Names[i], ".gpsm")) dwg_loader.acadnet_Xrecord_Set_String(Reg, i.ToString(), Names[i], acCurDb, false);
                    if (global::psm_sys.isFileType(Names[i], ".ipsm")) dwg_loader.acadnet_Xrecord_Set_String(Reg, i.ToString(), Names[i], acCurDb, false);
                    if (global::psm_sys.isFileType(Names[i], ".tsur")) dwg_loader.acadnet_Xrecord_Set_String(Reg, i.ToString(), Names[i], acCurDb, false);
                    if (global::psm_sys.isFileType(Names[i], ".rsur")) dwg_loader.acadnet_Xrecord_Set_String(Reg, i.ToString(), Names[i], acCurDb, false);
                }
            }
        }
        public static void acad_Load()
        {
            try
            {
                Names = dwg_loader.acad_Xrecord_LoadToList("LOADERS");
                // Both now refer to the same list object, so later edits to Names show through
                // TreanglesFiles until Names is reassigned.
                obmevel.psm_knl.psm_Global.psm_Vars.TreanglesFiles = Names;
            }
            catch { };
        }

    }
}
