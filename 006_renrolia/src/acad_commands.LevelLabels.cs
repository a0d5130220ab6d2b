/*
 * Draws labels for Civil 3D pipe networks and pairs pipes that connect. draw_otmetky labels each
 * pipe of the chosen networks with invert elevations, diameter, a flow arrow, slope and plan
 * length. It then asks for a TIN surface and labels each structure from get_vallevos with its
 * surface height and a smallest connection angle, and copies a sorted angle table to the
 * clipboard. The PSM_CIVIL_VDS_COL command finds pipe pairs that share a plan endpoint using
 * pntEuqal2d, reverses a copy of the first pipe when needed, and hands each pair to an overload
 * that reports success. MakeLine12 joins two lines end to end and then deletes the second.
 */
using System;
using System.Collections.Generic;
using System.Linq;


using System.Windows.Forms;

using Autodesk.Aec;
using Autodesk.Aec.Stamping;
using Autodesk.AutoCAD;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.Civil;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;

using obmevel.psm_knl;

using Entity = Autodesk.AutoCAD.DatabaseServices.Entity;
using Surface = Autodesk.Civil.DatabaseServices.Surface;
using piket = obmevel.psm_knl.psm_Kernel.piket;
using static obmevel.psm_knl.psm_User.functions;

namespace renrolia
{
	partial class acad_commands
	{
		/// <summary>
		/// Does nothing when hs is null or empty; otherwise only pipes whose NetworkName is in hs
		/// get labels. samle chooses between a single elevation label and a three-line coordinate
		/// label for structures.
		/// </summary>
		public void draw_otmetky(bool samle, HashSet<string>hs = null)
		{
			if (hs == null || hs.Count <1)
				return;



			List<string> hslist = new List<string>();
			string name;
			foreach (var dummy_name in hs)
			{
				name = dummy_name;
				hslist.Add(name);
			}

			List<Pipe> pipes = get_pipes(true);
			List<string> lo = new List<string>();
			foreach (var dummy_pipe in pipes)
			{
				Pipe pipe = dummy_pipe;
				if (hslist.IndexOf(pipe.NetworkName) == -1)
					continue;
				

				double dx, dy;
				dx = pipe.EndPoint.X - pipe.StartPoint.X;
				dy = pipe.EndPoint.Y - pipe.StartPoint.Y;
				double a, r_otm, p_otm,r_d,p_d;
				a = Math.Atan2(dy, dx);
				r_d = pipe.InnerDiameterOrWidth / 2;
				p_d = pipe.InnerDiameterOrWidth / 2;
				// Each invert is the centreline Z less half the inner diameter; e.g. start Z
				// 102.40 with inner diameter 0.3 gives 102.25, printed as "102.25".
				r_otm = pipe.StartPoint.Z - r_d;
				p_otm = pipe.EndPoint.Z - p_d;
				// The diameter is shown in millimetres, truncated, so 0.3 gives "%%C300", which
				// AutoCAD renders with a diameter sign.
				string ro = "%%C" + (int)(pipe.InnerDiameterOrWidth * 1000);
				DBText dBText = new DBText();
				dBText.Position = Pnt2dToPnt3d(Pnt3dToPnt2d(pipe.StartPoint));
				dBText.Height = 0.3;
				dBText.ColorIndex = 7;
				dBText.Rotation = a;
				dBText.TextString = String.Format("{0:000.00}", r_otm);
				acad_Func.add_Ent(dBText);

				DBText dBText1 = new DBText();
				dBText1.Position = Pnt2dToPnt3d(Pnt3dToPnt2d(pipe.EndPoint));
				dBText1.Height = 0.3;
				dBText1.ColorIndex = 6;
				// The end label is turned half a turn so it reads from the other end of the pipe.
				dBText1.Rotation = a + Math.PI;
				dBText1.TextString = String.Format("{0:000.00}", p_otm);
				acad_Func.add_Ent(dBText1);

				DBText txtRO = new DBText();
				// This is the plan midpoint of the pipe; the arrow, slope and length labels are
				// all placed from it.
				Point3d pnt = new Point3d(
					Math.Min(pipe.StartPoint.X, pipe.EndPoint.X) + Math.Abs(dx) / 2,
					Math.Min(pipe.StartPoint.Y, pipe.EndPoint.Y) + Math.Abs(dy) / 2,
					0);
				txtRO.Position = pnt;
				txtRO.Height = 0.3;
				txtRO.ColorIndex = 30;
				txtRO.Rotation = a;
				txtRO.TextString = ro;
				acad_Func.add_Ent(txtRO);

				
				


				double z_min = Math.Min(pipe.StartPoint.Z, pipe.EndPoint.Z);
				double dz = Math.Abs(pipe.StartPoint.Z - pipe.EndPoint.Z); 
				double i = 0;
				// A zero plan length leaves the slope at 0 rather than dividing by zero.
				if (pipe.Length2D != 0)
				{
					i = Math.Abs(dz / pipe.Length2D);
				}
				Polyline pl = new Polyline();

				// Segment widths give a shaft 0.5 wide from 0 to 3, then a head tapering from 1 to
				// 0.1 between 3 and 4, drawn along +X before rotation.
				double p0 = 0.5, p1 = 1, p2 = 0.1;
				pl.AddVertexAt(0, Pnt3dToPnt2d(pnt), 0, p0, p0);
				pl.AddVertexAt(1, new Point2d(pnt.X + 3, pnt.Y), 0, p1, p2);
				pl.AddVertexAt(2, new Point2d(pnt.X + 4, pnt.Y), 0, p2, p2);
				pl.ColorIndex = 33;
				Entity e = pl;

				// The arrow is drawn toward the end point. When the start is lower it is turned
				// half a turn, so it points to the lower end. The adjusted a also sets the slope
				// text rotation below.
				if (pipe.StartPoint.Z < pipe.EndPoint.Z)
					a += Math.PI;
				acadnet_Primitive_Rotate(ref e, a, pnt);
				acad_Func.add_Ent(e);


				

				DBText txtI = new DBText();
				double ia = a;
				txtI.Position = new Point3d(pnt.X, pnt.Y + 1, 0);
				txtI.HorizontalMode = TextHorizontalMode.TextMid;
				txtI.VerticalMode = TextVerticalMode.TextVerticalMid;
				txtI.AlignmentPoint = txtI.Position;
				txtI.Height = 1.5;
				txtI.ColorIndex = 44;

				if (ia > Math.PI / 2 && ia < -Math.PI / 2)
					txtI.Rotation = -ia;
				else
					txtI.Rotation = ia;
				txtI.TextString = String.Format("{0:0.0000}", Math.Abs(i));

				// A rotation past a quarter turn either way would read upside down, so the text is
				// spun half a turn about the midpoint.
				Entity eTextI = txtI;
				if (txtI.Rotation > Math.PI / 2 || txtI.Rotation < -Math.PI / 2)
					acadnet_Primitive_Rotate(ref eTextI, Math.PI, pnt);

				// The length label copies the placement and rotation of the slope text. It is then
				// enlarged and moved 1.5 up in Y; "#00.0" prints 7.26 as "07.3".
				var eLength = eTextI.Clone() as DBText;
				eLength.TextString = String.Format("{0:#00.0}", pipe.Length2D);
				var pos = eLength.Position;
				eLength.Height = 7;
				eLength.Position = new Point3d(pos.X, pos.Y + 1.5, 0);

				acad_Func.add_Ent(eLength);
				acad_Func.add_Ent(eTextI);





			}


			bool dummy;
			Entity e1;
			// Structure labels need a surface picked by the user. Any other pick ends the method
			// after the pipe labels are already drawn, and nothing reaches the clipboard.
			ObjectId id = get_ent("Укажите поверхность-tin", out dummy, out e1);
			if (e1 == null)
				return;
			if (!(e1 is Surface))
				return;
			Surface s = e1 as Surface;
			List<Autodesk.AutoCAD.DatabaseServices.Entity> ents = new List<Autodesk.AutoCAD.DatabaseServices.Entity>();

			var colodcs = get_vallevos();
			if (colodcs == null)
				return;
			int k;

			foreach (var dummy_c in colodcs)
			{
				Structure c = dummy_c;

				double z = 0;
				name = "";
				// z is the surface height at the structure's plan point, not the structure's own
				// elevation.
				getH_formSurface(out z, s, c.Position.X, c.Position.Y);
				Point3d point3d = new Point3d(c.Position.X + 3, c.Position.Y + 2, 0);

				double min_a = double.MaxValue;
				// The smallest angle over connected pipes is kept. A pipe whose X does not change
				// (tested through dy) counts as 0, and so does a pipe whose angle call throws.
				// Pipes whose entity cannot be read are skipped.
				for (k = 0; k < c.ConnectedPipesCount; k++)
				{
					Autodesk.AutoCAD.DatabaseServices.Entity e = acad_Func.get_entByID(c.get_ConnectedPipe(k));
					if (e != null)
					{
						Pipe p = e as Pipe;
						double dx, dy, a = 0;
						dx = p.EndPoint.Y - p.StartPoint.Y;
						dy = p.EndPoint.X - p.StartPoint.X;
						if (dy != 0)
						{
							try
							{
								Point2d[] p2ds = Get3HarPnt(c, p,p);
								
								piket p1 = MakeLine(new piket(p2ds[0].X, p2ds[0].Y, null, null, null, null), new piket(p2ds[1].X, p2ds[1].Y, null, null, null, null));

								piket p2d1 = MakeLine(new piket(p2ds[1].X, p2ds[1].Y, null, null, null, null), new piket(p2ds[1].X + 10, p2ds[1].Y, null, null, null, null));



								a = PSM_COMM_GET_ANGEL(p1, p2d1);
							}
							catch { }
						}

						if (a < min_a)
							min_a = a;
					}
					
				}


				if (c.ConnectedPipesCount > 0)
				{
					// Radians are converted to degrees, e.g. min_a 0.7854 gives "45.00".
					var v =  (180 * min_a / Math.PI);
					string angel = String.Format("{0:00.00}",v);
					// Each row is tab-separated: network name, normalised structure name, angle.
					lo.Add(c.NetworkName+"\t" + NormTxt(c.Name, '-')+ "\t" + angel);

					double txtH = 0.5;

					DBText txtA = new DBText();

					txtA.Position = point3d;
					txtA.ColorIndex = 40;
					txtA.Height = txtH;
					txtA.TextString = angel;

					ents.Add(txtA);

				}
				





				double ty = 0.5;
				string txt;
				// With samle set, one elevation label sits 1.5 above the structure. Otherwise a
				// three-line label at the angle text point gives Y, X and surface Z, each times
				// 1000 and rounded; e.g. Y 12.3456 gives 12346, and a zero value prints empty.
				if (samle)
				{
					point3d = new Point3d(c.Position.X, c.Position.Y + 1.5, 0);
					txt = String.Format("{0:000.00}", z);
				}

				else
				{
					ty = 0.25;
					txt = "СЮ:" +
					String.Format("{0:#}", c.Position.Y * 1000) + '\n' +
					"ЗВ:" +
					String.Format("{0:#}", c.Position.X * 1000) + '\n' +
					"Z:" +
					String.Format("{0:#}", z * 1000);
				}

				MText txtZ = new MText();
				txtZ.Location = point3d;
				txtZ.ColorIndex = 1;
				txtZ.Height = ty;
				txtZ.Contents = txt;

				if (!samle)
				{
					// This leader from the structure to the multi-line label is drawn only in
					// coordinate mode.
					Line l = new Line(new Point3d(c.Position.X, c.Position.Y, 0), new Point3d(txtZ.Location.X, txtZ.Location.Y, 0));
					l.ColorIndex = 1;
					ents.Add(l);
				}
					

				ents.Add(txtZ);
				

			}
			
			acad_Func.add_Ents(ents);

			if (lo.Count > 0)
			{
				lo.Sort();
				string dummy_str ="";
				foreach (var item in lo)
				{
					name = item;
					dummy_str += name + '\n';
				}
				// The sorted rows, joined with newlines, replace the clipboard text.
				System.Windows.Forms.Clipboard.SetText(dummy_str);
			}

			
		

		}

		/// <summary>
		/// Each unordered pair of pipes from get_pipes(false) is checked once. Pairs for which the
		/// overload returns true are counted, and the count is shown at the end.
		/// </summary>
		[CommandMethod("PSM_CIVIL_VDS_COL")]

		public void COMM_CIVIL_VDS_COL()
		{
			int k = 0;
			List<Pipe> pipes = get_pipes(false);
			for (int i = 0; i < pipes.Count; i++)
			{
				// Each pair once.
				for (int j = i + 1; j < pipes.Count; j++)
				{
					try
					{
						Pipe p1 = pipes[i];
						Pipe p2 = pipes[j];
						// When the ends already meet head to tail, the pipes go in that order.
						// When both end or both start at one point, a copy of p1 with swapped
						// points is passed, so p1 is not changed.
						if (pntEuqal2d(p1.EndPoint, p2.StartPoint))
						{
							if (COMM_CIVIL_VDS_COL(p1, p2))
								k++;
						}
						else
						if (pntEuqal2d(p2.EndPoint, p1.StartPoint))
						{
							if (COMM_CIVIL_VDS_COL(p2, p1))
								k++;
						}
						else
						if (pntEuqal2d(p1.EndPoint, p2.EndPoint))
						{
							Pipe p1_clone = p1.Clone() as Pipe;
							Point3d start_buffer, end_buffer;

							// Both points are copied before either is set, so the swap never reads
							// a point it has already overwritten.
							start_buffer = new Point3d(p1_clone.StartPoint.X, p1_clone.StartPoint.Y, p1_clone.StartPoint.Z);
							end_buffer = new Point3d(p1_clone.EndPoint.X, p1_clone.EndPoint.Y, p1_clone.EndPoint.Z);
							p1_clone.StartPoint = end_buffer;
							p1_clone.EndPoint = start_buffer;

							if (COMM_CIVIL_VDS_COL(p1_clone, p2))
								k++;
						}
						else
						if (pntEuqal2d(p1.StartPoint, p2.StartPoint))
						{
							Pipe p1_clone = p1.Clone() as Pipe;
							Point3d start_buffer, end_buffer;

							start_buffer = new Point3d(p1_clone.StartPoint.X, p1_clone.StartPoint.Y, p1_clone.StartPoint.Z);
							end_buffer = new Point3d(p1_clone.EndPoint.X, p1_clone.EndPoint.Y, p1_clone.EndPoint.Z);
							p1_clone.StartPoint = end_buffer;
							p1_clone.EndPoint = start_buffer;

							if (COMM_CIVIL_VDS_COL(p1_clone, p2))
								k++;
						}
					}
					catch(System.Exception e)
					{
						// An exception in one pair is reported, and the loops go on with the next
						// pair.
						MessageBox.Show("Ошибка 333: "+e.Message);
					}
					
				}
				
			}
			MessageBox.Show("Найдено решений " + k.ToString());
		}


	



		public void SwapPipePnt(ref Point3d p1, ref Point3d p2)
		{
			Point3d p_buffer = p1;
			p1 = p2;
			p2 = p_buffer;
		}

		/// <summary>
		/// X and Y are compared exactly, with no tolerance, and Z is ignored. Pipes at different
		/// depths over the same plan point therefore match.
		/// </summary>
		public bool pntEuqal2d(Point3d p1, Point3d p2)
		{
			return p1.X == p2.X && p1.Y == p2.Y;
		}

		/// <summary>
		/// Both ids are read as lines. Their starts and their ends are joined by two new lines of
		/// colour col, then the second entity is deleted. If either id is not found, nothing is
		/// drawn or deleted.
		/// </summary>
		public void MakeLine12(ObjectId id1,ObjectId id2,int col)
		{
			Entity e1, e2;
			e1 = acad_Func.get_entByID(id1);
			e2 = acad_Func.get_entByID(id2);
			if (e1 == null || e2 == null)
				return;
			Point3d p1_1 = (e1 as Line).StartPoint;
			Point3d p1_2 = (e1 as Line).EndPoint;


			Point3d p2_1 = (e2 as Line).StartPoint;
			Point3d p2_2 = (e2 as Line).EndPoint;

			Line l1 = new Line(p1_1, p2_1);
			Line l2 = new Line(p1_2, p2_2);
			
			l1.ColorIndex = col;
			l2.ColorIndex = col;
			acad_Func.add_Ent(l1);
			acad_Func.add_Ent(l2);
			acad_Func.delete_EntById(id2);



		}
		 

	}
}
