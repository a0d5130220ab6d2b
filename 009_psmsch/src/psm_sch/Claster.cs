/*
 * Splits a total flow Qall among a group of source flows. Each Potok in the group holds a share
 * Frac and a flow QSource, and CalcQ and CalcFrac derive one from the other. load builds the group
 * from a scheme and gives every member an equal share. EditClaster changes one share, the total or
 * one member's flow, and always ends by recomputing flows from shares.
 */
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.ApplicationServices;
using milevo;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using obmevel.psm_knl;
using psm_Kernel = obmevel.psm_knl.psm_Kernel;
namespace psm_sch
{
    public class Claster
    {
        public List<Potok> pots=new List<Potok>();
        public double Qall 
        {
            get;set;
        }
        public void CalcQ()
        {
            foreach (Potok q in pots)
                q.QSource = Qall * q.Frac;
            
        }
        public void CalcFrac()
        {
            foreach (Potok q in pots)
                q.Frac = q.QSource / Qall;
            
        }
        public void EditClaster(Potok EditPotok, double newFrac = 0, double QEditPotok = 0, double QEditClaster = 0)
        {
            if (newFrac > 0 && newFrac < 1)
            {
                // If the shares sum to one, they still do after this scaling; e.g. shares 0.5,
                // 0.25, 0.25 with the first set to 0.7 give C = 0.3/0.5 = 0.6, so 0.7, 0.15, 0.15.
                double C = (1 - newFrac)/(1-EditPotok.Frac);
                for (int i = 0; i < pots.Count; i++)
                    pots[i].Frac = pots[i].Equals(EditPotok) ? newFrac : pots[i].Frac * C;
                    
            }
            if (QEditClaster > 0)
                Qall = QEditClaster;
            if (QEditPotok > 0)
            {
                EditPotok.QSource = QEditPotok;
                // A new flow for one member makes the shares follow the flows against Qall, so
                // they need not sum to one afterwards.
                CalcFrac();
            }
            CalcQ();
        }
        public void load(psm_Shema sh, Polyline contur)
        {
            
            psm_Kernel.piket poly = psm_cfunc.dwg_loader.acadnet_Primitive_Load_CoordPolyLine2D_FOR_TRASSA(contur);
            // Only flows whose start point lies inside the outline and whose first node has no
            // incoming flows join the group; an empty group leaves the loop below with nothing to
            // do.
            pots = sh.pts.FindAll(x => poly.InPolygon(x.start.x, x.start.y) && x.n1.Input.Count == 0);
            foreach (Potok q in pots)
            {
                q.Frac = 1d / pots.Count;
                q.QSource = Qall / pots.Count;
            }
           
        }
    }
}
