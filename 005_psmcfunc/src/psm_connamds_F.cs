/*
 * Builds the entities for a cross-section profile of a route against the communications it
 * crosses, and returns them as one list. A horizontal window drives the whole method: it is three
 * units wider on each side than the span of the crossings. Route pipes and terrain segments are
 * clipped to that window, and the clipped terrain and pipe profiles feed a single depth dimension.
 * Each crossing then gets its section shapes, a leader and height dimension toward the route pipe,
 * and a leader describing the existing network; leader landings are stacked in 1.2-unit steps. The
 * combined extents of the crossing shapes and the terrain height then size a unit grid and a
 * ruler.
 */
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using obmevel.psm_knl;
using obmevel.psm_knl.psm_Kernel;
using milevo;
using System;
using System.Collections.Generic;
using psm_Kernel = obmevel.psm_knl.psm_Kernel;
using Point3d = Autodesk.AutoCAD.Geometry.Point3d;

namespace psm_cfunc {
public partial class psm_connamds_F
{
	/// <summary>
	/// Returns null when the route axis handle does not resolve to a polyline. cmm must hold at
	/// least one element, because its first and last entries fix the window and the last one also
	/// places the leader landing column.
	/// </summary>
	public static List<Entity> DRAW_PROFIL_PERES(
		Trassa trs,
		List<Communic> cmm,
		List<ObjectId> mv)
	{
		Autodesk.AutoCAD.ApplicationServices.Document doc = Application.DocumentManager.MdiActiveDocument;
		Database db = doc.Database;
		string aname = "Standard";
		// Looks up the dimension style by name in the active database; every aligned dimension
		// built below uses this id.
		ObjectId dStyleid = acadnet_Block_GetdimStyleByName_fromDatabase(aname, ref db);
		List<Entity> htl = new List<Entity>();
		Entity e_axe = null;
		acad_Func.get_obj_ByHandle(trs.AXE.ID, doc, ref e_axe);
		if (e_axe == null) return null;
		if (!(e_axe is Polyline)) return null;
		Polyline axe = (Polyline)e_axe;

		double t_dist = 3;
		// Profile x is divided by the route's ms.x to get drawing units. For example, ProfPos.x
		// 250 with ms.x 10 gives 25, and with a last entry at 40 the window runs from 22 to 43.
		double s1 = (cmm[0].ProfPos.x / trs.ms.x);
		double s2 = (cmm[cmm.Count - 1].ProfPos.x / trs.ms.x);
		double dist = (s2 - s1) / 2;
		double center = s1 + dist;
		double startGRID = s1 - t_dist;
		double endGRID = s2 + t_dist;
		//draw obj_______________________________________________________________
		arrPikets relefLines = trs.RelefLines[0].Get_arrPikets(true);
		arrPikets arrGR = new arrPikets();
		arrPikets arrGRS = new arrPikets();
		// Each route pipe is clipped to the window by four mutually exclusive cases, and pipes
		// wholly outside it match none. The elevation at a window edge is read from the pipe axis
		// through pGethProfil.
		foreach (Communic trub in trs.Trubs)
		{
			double x1 = trub.AXE.x;
			double x2 = trub.AXE.GetBase().x;
			// Gives the section height as a millimetre value divided by 1000: TEL_H_BLOCK when the
			// route's isSlabotochka() is true, otherwise Dia_project. For example, 530 gives 0.53.
			double d1 = trub.MyTrassa.isSlabotochka() ? trub.TEL_H_BLOCK / 1000d : trub.Dia_project / 1000d;
			if (x1 > startGRID && x2 < endGRID)
			{
				double ah1 = trub.AXE.H1.H;
				double ah2 = trub.AXE.GetBase().H1.H;
				// draw_Network_line adds to htl and collects the pipe profile in arrGRS, which
				// Max_Glub reads later.
				draw_Network_line(trub, htl, arrGRS, x1, x2, ah1, ah2, d1, trs.color);
			}
			if (x1 <= startGRID && x2 >= endGRID)
			{
				piket p1 = trub.AXE.pGethProfil(new piket(startGRID));
				piket p2 = trub.AXE.pGethProfil(new piket(endGRID));
				draw_Network_line(trub, htl, arrGRS, startGRID, endGRID, p1.H1.H, p2.H1.H, d1, trs.color);
			}
			if (x1 < startGRID && x2 > startGRID && x2 < endGRID)
			{
				piket p1 = trub.AXE.pGethProfil(new piket(startGRID));
				piket p2 = trub.AXE.GetBase();
				draw_Network_line(trub, htl, arrGRS, startGRID, x2, p1.H1.H, p2.H1.H, d1, trs.color);
			}
			if (x1 < endGRID && x1 > startGRID && x2 > endGRID)
			{
				piket p1 = trub.AXE;
				piket p2 = trub.AXE.pGethProfil(new piket(endGRID));
				draw_Network_line(trub, htl, arrGRS, x1, endGRID, p1.H1.H, p2.H1.H, d1, trs.color);
			}
		}
		// Walks terrain segments between consecutive pikets and clips them with the same four
		// cases as the pipes. Each drawn piece is also stored as a two-point profile in arrGR,
		// which Max_Glub and the grid's top edge use.
		for (int i = 0; i < relefLines.Count - 1; i++)
		{
			double p1x = relefLines[i].x / trs.ms.x;
			double p2x = relefLines[i + 1].x / trs.ms.x;
			// gl_Out holds both ends of the segment, so pGethProfil can read the terrain height at
			// a window edge from it.
			psm_Kernel.piket gl_Out = new psm_Kernel.piket(p1x, 0, relefLines[i].H1);
			gl_Out.Add(new psm_Kernel.piket(p2x, 0, relefLines[i + 1].H1));
			if (p1x >= startGRID && p2x <= endGRID)
			{ //линия зп в пределах сетки
				Line line_ZP = new Line(new Point3d(p1x, relefLines[i].H1.H, 0), new Point3d(p2x, relefLines[i + 1].H1.H, 0));
				line_ZP.ColorIndex = 0;
				line_ZP.Layer = SLOY_ZEM_EX;
				htl.Add(line_ZP);
				arrGR.Add(gl_Out);
			}
			// The segment spans the whole window, so the heights at both edges are taken from
			// gl_Out and the stored profile is rebuilt between the edges.
			if (p1x < startGRID && p2x > endGRID)
			{//стартовый пикет слева и конечный справа от сетки
				piket p1_gr = new piket(startGRID);
				piket p2_gr = new piket(endGRID);
				piket pl1_Out = gl_Out.pGethProfil(p1_gr);
				piket pl2_Out = gl_Out.pGethProfil(p2_gr);
				Line line_ZP = new Line(new Point3d(startGRID, pl1_Out.H1.H, 0), new Point3d(endGRID, pl2_Out.H1.H, 0));
				line_ZP.ColorIndex = 0;
				line_ZP.LineWeight = LineWeight.ByLineWeightDefault;
				line_ZP.Layer = SLOY_ZEM_EX;
				htl.Add(line_ZP);
				piket ep = new piket(startGRID, 0, pl1_Out.H1);
				ep.Add(new piket(endGRID, 0, pl2_Out.H1));
				arrGR.Add(ep);
			}
			if (p1x < startGRID && p2x > startGRID && p2x < endGRID)
			{ //стартовый пикет слева от сетки и конечный справа от начала сетки
				piket p1_gr = new piket(startGRID);
				piket pl1_Out = gl_Out.pGethProfil(p1_gr);
				Line line_ZP = new Line(new Point3d(startGRID, pl1_Out.H1.H, 0), new Point3d(p2x, relefLines[i + 1].H1.H, 0));
				line_ZP.ColorIndex = 0;
				line_ZP.LineWeight = LineWeight.ByLineWeightDefault;
				line_ZP.Layer = SLOY_ZEM_EX;
				htl.Add(line_ZP);
				piket ep = new piket(startGRID, 0, pl1_Out.H1);
				ep.Add(new piket(p2x, 0, relefLines[i + 1].H1));
				arrGR.Add(ep);
			}
			if (p1x < endGRID && p1x > startGRID && p2x > endGRID)
			{//стартовый пикет справа от начала сетки и конечный правее сетки
				piket p2_gr = new piket(endGRID);
				piket pl2_Out = gl_Out.pGethProfil(p2_gr);
				Line line_ZP = new Line(new Point3d(p1x, relefLines[i].H1.H, 0), new Point3d(endGRID, pl2_Out.H1.H, 0));
				line_ZP.ColorIndex = 0;
				line_ZP.LineWeight = LineWeight.ByLineWeightDefault;
				line_ZP.Layer = SLOY_ZEM_EX;
				htl.Add(line_ZP);
				piket ep = new piket(p1x, 0, relefLines[i].H1);
				ep.Add(new piket(endGRID, 0, pl2_Out.H1));
				arrGR.Add(ep);
			}
		}
		//отметки пересечения-----------------------------
		psm_Kernel.piket globalMM = Max_Glub(arrGR, arrGRS);

		if (globalMM != null)
		{
			// The dimension spans H1 to H2 at the returned x, with its text 0.1 to the right at
			// mid-height. For example, H1 100.00 and H2 102.35 give the label "2.35", and a lower
			// H2 gives a negative label.
			double dist_mm = globalMM.H2.H - globalMM.H1.H;
			Point3d dt_pp1 = new Point3d(globalMM.x, globalMM.H1.H, 0);
			Point3d dt_pp2 = new Point3d(globalMM.x, globalMM.H2.H, 0);
			Point3d tp_dt_p = new Point3d(globalMM.x + 0.1, globalMM.H1.H + dist_mm / 2, 0);
			string str_val = $"{dist_mm:#0.00}";
			AlignedDimension ptxt = new AlignedDimension(dt_pp1, dt_pp2, tp_dt_p, str_val, dStyleid);
			ptxt.Layer = SLOY_DIST_ZEM;
			htl.Add(ptxt);
		}
		//_________________________________________________________________________
		// рисуем пересечения
		Extents3d gext = new Extents3d();
		Extents3d Fgext = new Extents3d();
		bool hasFgext = false;
		// Leader landings are stacked 1.2 apart, so reserving count × 1.2 beyond the extreme
		// elevations leaves room for one landing per crossing; for example, 3 crossings reserve
		// 3.6.
		double step_V = cmm.Count * 1.2;
		// All leaders land in one column 0.35 to the right of the last crossing.
		double XML = (cmm[cmm.Count - 1].ProfPos.x / trs.ms.x) + 0.35;
		// yStart becomes the lowest crossing elevation and yEnd the highest H2 of a route pipe
		// zone found at any crossing. Crossings with no pipe or no zone there do not raise yEnd.
		double yStart = double.MaxValue;
		double yEnd = Double.MinValue;
		foreach (Communic cm in cmm)
		{
			yStart = Math.Min(cm.ProfPos.H1.H, yStart);
			double ml_ps = cm.ProfPos.x / trs.ms.x;
			Communic trb = GetTrbByX(ml_ps, trs);
			if (trb == null) continue;
			piket trb_h = trb.prHZone(cm.ProfPos.x, true);
			if (trb_h == null) continue;
			yEnd = Math.Max(trb_h.H2.H, yEnd);
		}
		// Project-pipe leaders then step down from yEnd, and existing-network leaders step up from
		// yStart.
		yEnd += step_V;
		yStart += -1 * step_V;
		foreach (Communic cm in cmm)
		{
			List<int> l_diams = null;
			List<int> l_diams1 = null;
			// Existing communications get a second diameter list, drawn as offset circles on the
			// FUTL layer; for project ones l_diams1 stays null.
			if (cm.IsProject)
				l_diams = cm.Get_project_Diams_Int(false);
			else
			{
				l_diams = cm.Get_Exist_Trubs_Int(false, 99);
				l_diams1 = cm.Get_Exist_Trubs_Int(true, 0);
			}
			double ml_ps = cm.ProfPos.x / trs.ms.x;
			// Rectangular, tel or channel sections are drawn as a closed rectangle centred on the
			// crossing.
			if (cm.isRECT_OR_TEL || cm.isKanal)
			{
				double tg_p_h = cm.ProfPos.H1.H;
				double h_left = 0, h_right = 0;
				// Width and height come from Sec.Size. If reading them throws, the width is parsed
				// from GB.w and divided by 1000 (for example, "800" gives 0.8) and the height
				// stays 0.
				try
				{
					h_right = cm.Sec.Size.x;
					h_left = cm.Sec.Size.y;
				}
				catch
				{
					double.TryParse(cm.GB.w, out h_right);
					h_right /= 1000;
				}
				// The default zone runs from the crossing elevation down by the height. Channels
				// take their zone from ExHZone instead.
				piket ph = new piket(0, 0, new descrH(tg_p_h, "не определен"), new descrH(tg_p_h - h_left, "не определен"));
				if (cm.isKanal)
					ph = cm.ExHZone(true);
				double ml_pp = cm.ProfPos.x / trs.ms.x;
				double osy = h_right / 2;
				Polyline raPoly = new Polyline();
				raPoly.AddVertexAt(0, new Point2d(ml_pp - osy, ph.H1.H), 0, 0, 0);
				raPoly.AddVertexAt(1, new Point2d(ml_pp + osy, ph.H1.H), 0, 0, 0);
				raPoly.AddVertexAt(2, new Point2d(ml_pp + osy, ph.H2.H), 0, 0, 0);
				raPoly.AddVertexAt(3, new Point2d(ml_pp - osy, ph.H2.H), 0, 0, 0);
				raPoly.Closed = true;
				raPoly.ColorIndex = cm.acadColor;
				raPoly.LineWeight = LineWeight.ByLineWeightDefault;
				raPoly.Layer = SLOY_PERES_EX_SOOR;
				// Each shape overwrites gext rather than merging into it, so after a crossing gext
				// holds the extents of the last shape drawn. The existing-network leader starts at
				// its bottom.
				gext = raPoly.GeometricExtents;
				htl.Add(raPoly);
			}
			if (!cm.isKanal)
			{
				List<double> pos_zv = new List<double>();
				List<double> pos_vd = new List<double>();
				// pos_zv and pos_vd are indexed in step with l_diams and l_diams1, so
				// getpositionsObj must give them at least as many entries.
				if (l_diams.Count > 0)
				{
					getpositionsObj(cm, trs, pos_zv, pos_vd);
					for (int qw = 0; qw < l_diams.Count; qw++)
					{
						if (l_diams[qw] > 0)
						{
							Circle j = new Circle();
							// Dividing by 2000 halves the diameter and applies the same 1/1000
							// scaling used elsewhere; for example, 219 gives a radius of 0.1095.
							// Entries of zero or less are skipped.
							j.Radius = l_diams[qw] / 2000d;
							j.Center = new Point3d(pos_zv[qw], cm.ProfPos.H1.H, 0);
							j.ColorIndex = cm.acadColor;
							j.Layer = SLOY_PERES_EX_PIPE;
							gext = j.GeometricExtents; ;
							htl.Add(j);

						}
					}
				}
				if (l_diams1 != null && l_diams1.Count > 0)
				{
					for (int qw = 0; qw < l_diams1.Count; qw++)
					{
						if (l_diams1[qw] > 0)
						{
							Circle j = new Circle();
							j.Radius = l_diams1[qw] / 2000d;
							// These circles sit FDY/1000 above the crossing elevation; for
							// example, FDY 150 raises them by 0.15.
							j.Center = new Point3d(pos_vd[qw], cm.ProfPos.H1.H + cm.FDY / 1000d, 0);
							j.ColorIndex = 0;
							j.Layer = SLOY_PERES_EX_FUTL;
							gext = j.GeometricExtents;
							htl.Add(j);
						}
					}
				}
				if (cm.Shit != null)
				{
					if (cm.Shit.w > 0 && cm.Shit.h > 0)
					{
						double ppx = cm.ProfPos.x / trs.ms.x;
						// Like the other shapes, the slab's Y uses the raw elevation.
						double ppy = cm.ProfPos.H1.H;
						// Width and height are halved and scaled the same way, and the rectangle
						// is centred on the crossing shifted up by FDY/1000. For example, 1000 by
						// 200 gives half-sizes of 0.5 and 0.1.
						double w = cm.Shit.w / 2000d;
						double h = cm.Shit.h / 2000d;
						double dy = cm.FDY / 1000d;
						Polyline raBlctPoly = new Polyline();
						raBlctPoly.AddVertexAt(0, new Point2d(ppx - w, ppy - h + dy), 0, 0, 0);
						raBlctPoly.AddVertexAt(1, new Point2d(ppx + w, ppy - h + dy), 0, 0, 0);
						raBlctPoly.AddVertexAt(2, new Point2d(ppx + w, ppy + h + dy), 0, 0, 0);
						raBlctPoly.AddVertexAt(3, new Point2d(ppx - w, ppy + h + dy), 0, 0, 0);
						raBlctPoly.Closed = true;
						raBlctPoly.ColorIndex = 0;
						raBlctPoly.LineWeight = LineWeight.ByLineWeightDefault;
						raBlctPoly.Layer = SLOY_PERES_EX_SOOR;
						gext = raBlctPoly.GeometricExtents;
						htl.Add(raBlctPoly);
					}
				}
			}
			// Leaders, dimensions and grid extents are added only for crossings where GetTrbByX
			// finds a route pipe at the scaled x. Other crossings still get their shapes.
			Communic trb1 = GetTrbByX(ml_ps, trs);

			if (trb1 != null)
			{
				piket ph = trb1.prHZone(cm.ProfPos.x, true);
				piket ph1 = cm.ExHZone(true);
				if (ph != null && ph1 != null)
				{
					// Status 3 suppresses the project leader. For status 2 the leader starts at
					// the pipe's H2 and the height dimension ends at the crossing's H1. Otherwise
					// they use the pipe's H1 and the crossing's H2.
					int status = statusH(ph, ph1);
					if (status != 3)
					{
						Point3d StartPointML = new Point3d(ml_ps, ph.H1.H, 0);
						Point3d EndPointML = new Point3d(XML, yEnd, 0);
						double H = ph1.H2.H;
						if (status == 2)
						{
							StartPointML = new Point3d(ml_ps, ph.H2.H, 0);
							EndPointML = new Point3d(XML, yEnd, 0);
							H = ph1.H1.H;
						}
						// Each project leader lowers the next landing by 1.2.
						yEnd -= 1.2;
						MLeader leadertst = null;
						String text = PresentationSec(trb1);
						// The label is the pipe description plus one elevation formatted "#.00":
						// H1 with the "н.тр." suffix for status 1, and H2 with "в.тр." otherwise.
						String bnb = status == 1 ? ph.H1.FH(true, "#.00") + "н.тр." : ph.H2.FH(true, "#.00") + "в.тр.";
						text = text + "\n" + bnb;
						acad_Func.acadnet_add_MLeader(text, StartPointML, EndPointML, ref leadertst, null);
						leadertst.Layer = SLOY_PROJ_NETWORK_ML;
						htl.Add(leadertst);

						// рисуем расстояние по высоте между ними:

						Point3d p1 = new Point3d(ml_ps, StartPointML.Y, 0);
						Point3d p2 = new Point3d(ml_ps, H, 0);
						Point3d txp = new Point3d(p1.X + 0.4, p1.Y + ((p2.Y - p1.Y) / 2), 0);
						// The text is the absolute height difference rounded to two places; for
						// example, 98.40 and 99.75 give "1.35".
						double dist1 = Math.Abs(p2.Y - p1.Y);
						string txt = Math.Round(dist1, 2).ToString();
						AlignedDimension fl = new AlignedDimension(
						p1,
						p2,
						txp,
						txt,
						dStyleid);
						fl.Layer = SLOY_DIST_NETWORK;
						htl.Add(fl);
					}
				}
				// This leader lands at yStart, which then rises by 1.2 for the next
				// existing-network leader.
				String textEx = PresentationSecExist(cm);
				// строим выноску со ссылкой на существующую сеть........
				Point3d expos = new Point3d((cm.ProfPos.x / trs.ms.x), gext.MinPoint.Y, 0);
				MLeader leadertstExist = null; ;
				acad_Func.acadnet_add_MLeader(textEx, expos, new Point3d(XML, yStart, 0), ref leadertstExist, null);
				leadertstExist.Layer = SLOY_PERES_ML;
				htl.Add(leadertstExist);
				yStart += 1.2;
				// Fgext unions the per-crossing extents. The first one is copied rather than
				// merged, so the default zero extents do not pull the grid toward the origin.
				if (hasFgext)
					Fgext.AddExtents(gext);
				else
				{
					Fgext = gext;
					hasFgext = true;
				}
			}
		}
		// рисуем сетку ---------------------------
		double ymin = BtnVal(Fgext.MinPoint.Y) - 2;
		// The grid bounds come from Fgext passed through LefVal, RghVal and BtnVal, widened by
		// t_dist on each side and by 2 below.
		double xmin = LefVal(Fgext.MinPoint.X) - t_dist;
		double xmax = RghVal(Fgext.MaxPoint.X) + t_dist;
		// The top of the grid is the highest terrain end stored in arrGR. If arrGR is empty it
		// stays at double.MinValue and no horizontal lines are drawn.
		double ymax = Double.MinValue;
		foreach (psm_Kernel.piket oj in arrGR)
		{
			ymax = Math.Max(ymax, oj.H1.H);
			ymax = Math.Max(ymax, oj.GetBase().H1.H);
		}
		// Grid lines are drawn at every whole unit; for example, xmin 19 and xmax 46 give 28
		// vertical lines.
		for (double i = xmin; i <= xmax; i++)
		{
			Point3d xx1 = new Point3d(i, ymin, 0);
			Point3d xx2 = new Point3d(i, ymax, 0);
			Line lineNet = new Line(xx1, xx2);
			lineNet.LineWeight = LineWeight.ByLineWeightDefault;
			lineNet.Layer = SLOY_GRID;
			htl.Add(lineNet);
		}
		for (double j = ymin; j <= ymax; j++)
		{
			Point3d xx1 = new Point3d(xmin, j, 0);
			Point3d xx2 = new Point3d(xmax, j, 0);
			Line lineNet = new Line(xx1, xx2);
			lineNet.LineWeight = LineWeight.ByLineWeightDefault;
			lineNet.Layer = SLOY_GRID;
			htl.Add(lineNet);
		}
		//___добавляем линийку_____________________________________________________

		Loacal_lineyka(xmin, 0.25, htl, ymin, ymax + 1, mv);
		// Just above, Loacal_lineyka receives the left grid edge, 0.25, htl, the grid bottom, a
		// top one unit above the grid, and mv. The returned list keeps the entities in the order
		// they were built.
		return htl;
	}
}
}
