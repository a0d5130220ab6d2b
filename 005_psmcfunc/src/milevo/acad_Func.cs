using System;
using Autodesk.AutoCAD.Runtime;
using System.Collections.Generic;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Windows;
using System.Windows.Forms;
using System.Drawing;
using obmevel.psm_knl;
using obmevel.psm_knl.psm_Kernel;
using obmevel.psm_knl.psm_Global;
using psm_cfunc;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;
using Point3d = Autodesk.AutoCAD.Geometry.Point3d;
namespace milevo
{
	public static partial class acad_Func
	{
		/// <summary>
		/// Merges two six-point chamber contours into two six-point outlines. The first uses cont1
		/// points 0, 1 and 5 and cont2 points 0, 1 and 5. The second uses points 2, 3 and 4. Both
		/// lists need at least six points.
		/// </summary>
		public static List<Point2d>[] KameraKonturStena(List<Point2d> cont1,List<Point2d> cont2)
		{
			List<Point2d> retDescr = new List<Point2d>();
			List<Point2d> retTSSTable = new List<Point2d>();
			// camTop is built from cont1 points 1 and 2, and camBase from points 4 and 5. Points
			// from cont2 are passed through Pnt_Perpendicular against these two pikets before
			// being added.
			piket camTop = new piket(cont1[1].X,
			                          cont1[1].Y,null,null,null,null);
			camTop.Add(new piket(cont1[2].X,
			                    cont1[2].Y,null,null,null,null));
			piket camBase = new piket(cont1[4].X,
			                          cont1[4].Y,null,null,null,null);
			camBase.Add(new piket(cont1[5].X,
			                    cont1[5].Y,null,null,null,null));
			
			retDescr.Add(cont1[0]);
			retDescr.Add(cont1[1]);
			piket p1 = camTop.Pnt_Perpendicular(new piket(cont2[1].X,
			                               cont2[1].Y,
			                               null,null,null,null));
			retDescr.Add(new Point2d(p1.x,p1.y));
			retDescr.Add(cont2[0]);
			piket p2 = camBase.Pnt_Perpendicular(new piket(cont2[5].X,
			                               cont2[5].Y,
			                               null,null,null,null));
			retDescr.Add(new Point2d(p2.x,p2.y));
			retDescr.Add(cont1[5]);
			
			retTSSTable.Add(cont1[3]);
			retTSSTable.Add(cont1[2]);
			piket p3 = camTop.Pnt_Perpendicular(new piket(cont2[2].X,
			                               cont2[2].Y,
			                               null,null,null,null));
			retTSSTable.Add(new Point2d(p3.x,p3.y));
			retTSSTable.Add(cont2[3]);
			piket p4 = camBase.Pnt_Perpendicular(new piket(cont2[4].X,
			                               cont2[4].Y,
			                               null,null,null,null));
			retTSSTable.Add(new Point2d(p4.x,p4.y));
			retTSSTable.Add(cont1[4]);
			
			return new List<Point2d>[]{
				retDescr,
				retTSSTable
			};
		}
		
		/// <summary>
		/// Builds a chamber outline around polyline vertex `vertex`: segment (vertex-1, vertex) is
		/// offset by w1 on both sides and segment (vertex, vertex+1) by w2. Corner points and the
		/// ends of the trimmed side offsets are then collected. It needs a vertex with a neighbour
		/// on each side, and returns null for vertex 0 or a vertex at or past the end.
		/// </summary>
		public static List<Point2d> KameraKontur(Autodesk.AutoCAD.DatabaseServices.Polyline pl,
										  int vertex,
										  bool test,
										  double w1,double w2,
										  bool withDblPnts)
		{
			if (vertex==0) return null;
			if (vertex>=pl.NumberOfVertices-1) return null;
			double leng = pl.GetDistanceAtParameter(vertex);
			Point3d p1=pl.GetPoint3dAt(vertex-1);
			Point3d p2=pl.GetPoint3dAt(vertex);
			Point3d p3=pl.GetPoint3dAt(vertex+1);
			piket opor = new piket(pl.GetPoint3dAt(vertex).X,
			                       pl.GetPoint3dAt(vertex).Y,null,null,null,null);
			
			
			Line[] lns=new Line[2]{
				new Line(p1,p2),
				new Line(p2,p3)
			};
			
			// If each GetOffsetCurves call yields one curve, the list order is: segment 1 at +w1,
			// segment 1 at -w1, segment 2 at +w2, segment 2 at -w2. The index pairs [0]/[2] and
			// [1]/[3] below rely on this order to pair the same side of both segments.
			List<Entity> offset = new List<Entity>();
			double[] wds = new double[]{w1,w2};
			for (int lin=0;lin<lns.Length;lin++)
			{
				Curve cur = lns[lin] as Curve;
				double[] dists=new double[2]{wds[lin],-wds[lin]};
				
				foreach (double d in dists)
				{
					DBObjectCollection ofsets=cur.GetOffsetCurves(d);
					foreach (DBObject dbo in ofsets)
						offset.Add(dbo as Entity);
				}
			}
			
			List<Point2d> retVal = new List<Point2d>();
			Point3dCollection p3dcoll = new Point3dCollection();
			// ExtendBoth lets the two same-side offsets meet at their extended corner even when
			// the segments themselves do not overlap there.
			offset[0].IntersectWith(offset[2],Intersect.ExtendBoth,p3dcoll,IntPtr.Zero,IntPtr.Zero);
			foreach (Point3d p in p3dcoll)
			{
				Circle c = new Circle(p,Vector3d.ZAxis,0.1);
				c.ColorIndex = 1;
				if (test) add_Ent(c);
				piket pok = new piket(p.X,p.Y,null,null,null,null);
				piket pkperp = new piket(p1.X,p1.Y,null,null,null,null);
				pkperp.Add(opor);
				piket a = pkperp.Pnt_Perpendicular(pok);
				piket tot = a;
				tot.Add(opor);
				double direcLeng = tot.Len();
				// The distance back from the vertex is never shorter than the half-width. For
				// example, w1 = 0.5 with a corner projecting 0.3 from the vertex gives 0.5.
				if (direcLeng<w1) direcLeng=w1;
				retVal.Add(new Point2d(p.X,p.Y));
				Line lagain = new Line(p1,pl.GetPointAtDist(leng-direcLeng));
				DBObjectCollection coll_1 = (lagain as Curve).
					GetOffsetCurves(w1);
				foreach (DBObject dbo in coll_1)
				{
					(dbo as Line).ColorIndex = 1;
					if (test) add_Ent(dbo as Entity);
					//средняя точка
					Point3d posp = (dbo as Line).EndPoint;
					// The end point of the shortened offset is skipped when it coincides exactly
					// with the corner, unless withDblPnts asks for duplicates. This keeps the
					// point list free of repeated vertices.
					if ((posp.X!=p.X || posp.Y!=p.Y) || withDblPnts)
					retVal.Add(new Point2d(posp.X,posp.Y));
				}
				DBObjectCollection coll_2 = (lagain as Curve).GetOffsetCurves(-w1);
				foreach (DBObject dbo in coll_2)
				{
					(dbo as Line).ColorIndex = 2;
					if (test) add_Ent(dbo as Entity);
					//средняя точка
					Point3d posp = (dbo as Line).EndPoint;
					if ((posp.X!=p.X || posp.Y!=p.Y)|| withDblPnts)
					retVal.Add(new Point2d(posp.X,posp.Y));
				}
			}
			
			p3dcoll.Clear();
			offset[1].IntersectWith(offset[3],Intersect.ExtendBoth,p3dcoll,IntPtr.Zero,IntPtr.Zero);
			foreach (Point3d p in p3dcoll)
			{
				Circle c = new Circle(p,Vector3d.ZAxis,0.1);
				c.ColorIndex = 5;
				if (test) add_Ent(c);
				piket pok = new piket(p.X,p.Y,null,null,null,null);
				// pkperp refers to the same piket object as opor, not a copy. The Add call below
				// works on that shared object.
				piket pkperp = opor;
				pkperp.Add(new piket(p3.X,p3.Y,null,null,null,null));
				piket a = pkperp.Pnt_Perpendicular(pok);
				piket tot = a;
				tot.Add(opor);
				double direcLeng = tot.Len();
				retVal.Add(new Point2d(p.X,p.Y));
				
				// The clamp to w2 happens after the corner is recorded, so the corner point itself
				// is never affected by it.
				if (direcLeng<w2) direcLeng=w2;
				Line lagain = new Line(pl.GetPointAtDist(leng+direcLeng),p3);
				DBObjectCollection coll_1 = (lagain as Curve).
					GetOffsetCurves(w2);
				foreach (DBObject dbo in coll_1)
				{
					(dbo as Line).ColorIndex = 3;
					if (test) add_Ent(dbo as Entity);
				}
				DBObjectCollection coll_2 = (lagain as Curve).GetOffsetCurves(-w2);
				foreach (DBObject dbo in coll_2)
				{
					(dbo as Line).ColorIndex = 4;
					if (test) add_Ent(dbo as Entity);
				}
				// coll_2 (the -w2 side) is read before coll_1 so the outline continues around the
				// contour from the side where the first segment's points finished.
				foreach (DBObject dbo in coll_2)
				{
					//средняя точка
					Point3d posp = (dbo as Line).StartPoint;
					if ((posp.X!=p.X || posp.Y!=p.Y) || withDblPnts)
					retVal.Add(new Point2d(posp.X,posp.Y));
				}
				foreach (DBObject dbo in coll_1)
				{
					//средняя точка
					Point3d posp = (dbo as Line).StartPoint;
					if ((posp.X!=p.X || posp.Y!=p.Y)|| withDblPnts)
					retVal.Add(new Point2d(posp.X,posp.Y));
				}
			}
			return retVal;
		}
		/// <summary>
		/// Функция вставки статического  блока
		/// </summary>
		/// <param name="id">
		/// ObjectID блока в таблице блоков объекта Database
		/// </param>
		/// <param name="pos">
		/// позиция точки вставки
		/// </param>
		/// <param name="rot">
		/// угол поворота блока
		/// </param>
		/// <param name="sc">
		/// масштаб блока
		/// </param>
		/// <returns>
		/// BlockReference
		/// </returns>
		public static BlockReference acadnet_Create_BlockReference(ObjectId id,Point3d pos,double rot,double sc)
		{
			try
			{
				BlockReference blk = new BlockReference(pos,id);
				// Zero, negative and 1 all leave the default scale, so only a positive factor
				// other than 1 is applied.
				if (sc!=0 && sc!=1 && sc>0)
					blk.ScaleFactors = new Scale3d(sc,sc,sc);
				blk.Rotation = rot;
				return blk;
			}
			catch
			{
				return null;	
			}
		}
		/// <summary>
		/// the function of creation static block from entity collection and insertion it into model space
		/// </summary>
		/// <param name="ents">
		/// entities object list
		/// </param>
		/// <param name="BlkName">
		/// new block name
		/// </param>
		/// <param name="pos">
		/// insert point
		/// </param>
		/// <param name="scale">
		/// block scale
		/// </param>
		/// <returns>
		/// block reference object
		/// </returns>
		public static BlockReference CREATE_BLOCK_ELEMENTS(List<Entity> ents,
		                                                   string BlkName,Point3d pos ,double scale)
		  {
            try
            {
                ObjectId btrId;
                btrId = new ObjectId();
                // With filter false, this returns the id of an existing block of the same name or
                // creates an empty one. Entities are then appended to that definition, even when
                // it already holds entities.
                acadnet_Blocks_AddByName_(BlkName, ref btrId, false);
                Document doc = Application.DocumentManager.MdiActiveDocument;
                Database db = doc.Database;
                acadnet_add_entity_to_DataBase(doc, db, BlkName, ents);
                BlockReference Blk = acadnet_Create_BlockReference(btrId, pos, 0, scale);
                if (Blk != null) Blk.Position = pos;
                return Blk;
            }
            catch
            {
                return null;
            }
		  }
		/// <summary>
		/// the function of creation static block from entity collection and insertion it into model space
		/// </summary>
		/// <param name="ents">
		/// entities object array
		/// </param>
		/// <param name="BlkName">
		/// new block name
		/// </param>
		/// <param name="pos">
		/// insert point
		/// </param>
		/// <param name="scale">
		/// block scale
		/// </param>
		/// <returns>
		/// block reference object
		/// </returns>
		public static BlockReference CREATE_BLOCK_ELEMENTS(Entity[] ents,
		                                                   string BlkName,Point3d pos ,double scale)
		  {
			try
			{
				ObjectId btrId;
				btrId=new ObjectId();
				// попытка поиска блока с переданным именем
				if (acadnet_isDescBlock(BlkName, ref btrId)) // такой блок уже есть в базе данных
				{
					return acadnet_Create_BlockReference(btrId, pos, 0, scale);	
				}
				// создание нового блока
				ObjectId btrIdNew;
				btrIdNew=new ObjectId();
				acadnet_Blocks_AddByName_(BlkName, ref btrIdNew, false);
			    Document doc = Application.DocumentManager.MdiActiveDocument;
				Database db = doc.Database;
				acadnet_add_entity_to_DataBase(doc, db, BlkName, ents.ToList());
				return acadnet_Create_BlockReference(btrIdNew, pos, 0, scale);
			}
		  catch
			{
				return null;
			}
		  }
		/// <summary>
		/// the function of creation static block from entity collection and insertion it into model space
		/// </summary>
		/// <param name="ents">
		/// entities object list (link)
		/// </param>
		/// <param name="BlkName">
		/// block name
		/// </param>
		/// <param name="pos">
		/// insert point
		/// </param>
		/// <param name="scale">
		/// block scale
		/// </param>
		/// <returns>
		/// Block reference or null
		/// </returns>
		public static BlockReference CREATE_BLOCK_ELEMENTS(ref List<Entity> ents,
		                                                   string BlkName,Point3d pos ,double scale)
		  {
			try
			{
				ObjectId btrId;
				btrId=new ObjectId();
				if (acadnet_isDescBlock(BlkName, ref btrId)) return acadnet_Create_BlockReference(btrId, pos, 0, scale);
				acadnet_Blocks_AddByName_(BlkName, ref btrId, false);
			    Document doc = Application.DocumentManager.MdiActiveDocument;
				Database db = doc.Database;
				acadnet_add_entity_to_DataBase(doc, db, BlkName, ents);
				BlockReference Blk = acadnet_Create_BlockReference(btrId, pos, 0, scale);
				if (Blk!=null) Blk.Position = pos;
				return Blk;
			}
		  catch
			{
				return null;
			}
		  }
		/// <summary>
		/// Builds five closed beam layer polylines from five pikets, using x and H1.H as the point.
		/// lev must hold at least five values. They are divided by k before being subtracted from
		/// the heights, so lev[0] = 300 gives a drop of 0.3.
		/// </summary>
		public static List<Entity> CreateEnts_Beam(piket pk1,piket pk2,piket pk3,piket pk4,piket pk5,
		                                         int[] lev)
		{
			Point2d p1 = new Point2d(pk1.x,pk1.H1.H);
			Point2d p2 = new Point2d(pk2.x,pk2.H1.H);
			Point2d p3 = new Point2d(pk3.x,pk3.H1.H);
			Point2d p4 = new Point2d(pk4.x,pk4.H1.H);
			Point2d p5 = new Point2d(pk5.x,pk5.H1.H);
			List<Polyline> pls = new List<Polyline>();
			while (pls.Count<5) pls.Add(new Polyline());
			double k = 1000;
			// AddVertexAt(0, ...) puts each new point at the front, so pls[0] and the layer
			// polylines end up with their vertices in the reverse of the order written.
			pls[0].AddVertexAt(0,p1,0,0,0);
			pls[0].AddVertexAt(0,p3,0,0,0);
			pls[0].AddVertexAt(0,new Point2d(p3.X,p3.Y-lev[0]/k),0,0,0);
			pls[0].AddVertexAt(0,new Point2d(p2.X,p2.Y-lev[0]/k),0,0,0);
			pls[0].AddVertexAt(0,new Point2d(p2.X,p2.Y-(lev[0]+lev[1])/k),0,0,0);
			pls[0].AddVertexAt(0,new Point2d(p1.X,p1.Y-(lev[0]+lev[1])/k),0,0,0);
			pls[1].AddVertexAt(0,new Point2d(p2.X,p2.Y-(lev[0]+lev[1])/k),0,0,0);
			pls[1].AddVertexAt(1,new Point2d(p2.X,p2.Y-(lev[0]+lev[2]+lev[3]+lev[4])/k),0,0,0);
			pls[1].AddVertexAt(2,new Point2d(p4.X,p4.Y-(lev[0]+lev[1])/k),0,0,0);
			int curr = 2;
			// Each pair tops[n]/bottoms[n] is one layer band. The bottom of a band is the top of
			// the next. For example, lev = {100, 0, 200, 300, 400} gives bands 100–300, 300–600
			// and 600–1000, which become 0.1–0.3, 0.3–0.6 and 0.6–1.0 after division by k.
			double[] tops = new double[]{lev[0],lev[0]+lev[2],lev[0]+lev[2]+lev[3]};
			double[] bottoms = new double[]{lev[0]+lev[2],lev[0]+lev[2]+lev[3],lev[0]+lev[2]+lev[3]+lev[4]};
			for (int n=0;n<tops.Length;n++)
			{
				// The first two bands run from p2 to p3, and the third runs from p2 to p5.
				Point2d pe = n>1 ? p5 : p3;
				pls[curr].AddVertexAt(0,new Point2d(pe.X,pe.Y-tops[n]/k),0,0,0);
				pls[curr].AddVertexAt(0,new Point2d(p2.X,p2.Y-tops[n]/k),0,0,0);
				pls[curr].AddVertexAt(0,new Point2d(p2.X,p2.Y-bottoms[n]/k),0,0,0);
				pls[curr].AddVertexAt(0,new Point2d(pe.X,pe.Y-bottoms[n]/k),0,0,0);
				curr++;
			}
			// Only closed polylines are returned. pls[1] is closed over its three points, so it
			// forms a triangle.
			foreach (Polyline pl in pls) pl.Closed = true;
			List<Entity> retVal = new List<Entity>();
			retVal.AddRange(pls);
			return retVal;
		}
		/// <summary>
		/// Функция возврата значения первого найденного атрибута блока из списка тегов
		/// </summary>
		/// <param name="blk">
		/// Вставка блока с содержащими ее атрибутами
		/// </param>
		/// <param name="AttrName">
		/// Массив тегов искомых атрибутов блока
		/// </param>
		/// <returns></returns>
		public static string GetAtrVal(BlockReference blk,string[] AttrName)
		{
			DBObjectCollection atNames=new DBObjectCollection();
			AttributeCollection AttCol = blk.AttributeCollection;
			if (AttCol==null) return "";
			List<string> lstNames=AttrName.ToList();
			Document doc = Application.DocumentManager.MdiActiveDocument;
			Database db = doc.Database;
			string retVal="";
			using (Transaction tx = db.TransactionManager.StartTransaction())
			{
				foreach (ObjectId bsAttId in AttCol)
				{
					object obj = tx.GetObject(bsAttId, OpenMode.ForRead);
					AttributeReference att = obj as AttributeReference;
					// The first attribute whose tag is anywhere in AttrName wins, in attribute
					// order rather than in the order of the tags. If no tag matches, the result is
					// "".
					if (lstNames.IndexOf(att.Tag)!=-1)
					{
						retVal = att.TextString;
						break;
					}
				}
				tx.Commit();
			}
			return retVal;
		}

		/// <summary>
		/// A ratio of 1 over a full 0–2π sweep makes a circle of the given radius, built as an
		/// ellipse.
		/// </summary>
		public static Ellipse CreateEllipse(Point3d p3d, double radius,int Color)
		{
			Ellipse e =
				new Ellipse(p3d,
				            new Vector3d(0, 0, 1),
				            new Vector3d(radius, 0, 0),
				            1, // Ratio
				            0, // Start param 
				            2 * Math.PI // End param
				           ); // Создается эллипс
			e.ColorIndex = Color;
			return e;
		}
		
		// функция добавления нового Layer
		/// <summary>
		/// функция добавления нового Layer по переданному имени
		/// </summary>
		/// <param name="NewName">
		/// имя нового слоя
		/// </param>
		/// <returns>
		/// Если успешно 
		/// true 
		/// иначе false
		/// </returns>
		public static bool acadnet_add_Layer(string NewName)
		{
			Document doc = Application.DocumentManager.MdiActiveDocument;
			if (doc==null) return false;
			Database db = doc.Database;
			// Commas are replaced because a layer name cannot contain one. For example, "A,B"
			// becomes "A_B".
			NewName = NewName.Replace(",","_");
			bool ret = true;
			using (doc.LockDocument())
			{
				using (Transaction tx = db.TransactionManager.StartTransaction())
				{
					LayerTable lt = tx.GetObject(db.LayerTableId, OpenMode.ForWrite) as LayerTable;
					// An existing layer is left untouched and the method returns true. false is
					// returned only when creation throws.
					if (!lt.Has(NewName))
					{
						LayerTableRecord ltr = new LayerTableRecord();
						try
						{
							ltr.Name = NewName;
							if (!lt.IsWriteEnabled) lt.UpgradeOpen();
							lt.Add(ltr);
							tx.AddNewlyCreatedDBObject(ltr, true);
						}
						catch
						{
							ret = false;
						}
					}
					tx.Commit();
				}
			}
			return ret;
		}
		/// <summary>
		/// Adds the layer when it is missing and returns its name, so callers can assign it to an
		/// entity at once; null means there is no open document or database.
		/// </summary>
		public static string acadnet_Add_laeyer(string NewName)
		{
			Document adoc = Application.DocumentManager.MdiActiveDocument;
			if (adoc == null) return null;
			Database adb = adoc.Database;
			if (adb == null) return null;
			using (DocumentLock docloc = adoc.LockDocument())
			{
				using (Transaction Tr = adb.TransactionManager.StartTransaction())
				{
					LayerTable Lt = (LayerTable)Tr.GetObject(adb.LayerTableId, OpenMode.ForWrite);
					if (!Lt.Has(NewName))
					{
						LayerTableRecord Ltr = new LayerTableRecord();
						Ltr.Name = NewName;
						if (!Lt.IsWriteEnabled) Lt.UpgradeOpen();
						Lt.Add(Ltr);
						Tr.AddNewlyCreatedDBObject(Ltr, true);
					}
					Tr.Commit();
				}
			}
			return NewName;
		}
		//тестовая отрисовка сечения трассы (ОСТАВИТЬ ТОЛЬКО ДЛЯ ТЕСТОВ, НЕ УДАЛЯТЬ!)
		[CommandMethod("PSM_TEST_SEC")]
		public static void COMM_TEST_SEC()
		{
			Communic comm= new Communic(new piket(0,0,null,null,null,null),"");
			string secColumns = "2х100,200,200/100R + 2*100/100 + 4х300";
			string secDepths  = "100,100,100 + + 3х150";
			NetWork_Sec newSec = Sec_functions.CreateSec(secColumns,secDepths);
			comm.SecExist = newSec;
			comm.ProfPos = new piket(0,0,null,null,null,null);
			Draw_Sec_EX(comm,0.2,1);
		}
		/// <summary>
		/// Draws the cross-section of per.SecExist at per.ProfPos. Sizes are divided by 1000 and
		/// multiplied by kx horizontally and ky vertically, so pipes become ellipses when kx and ky
		/// differ. Ellipses go straight to model space through add_Ent.
		/// </summary>
		public static List<Entity> Draw_Sec_EX(Communic per,double kx,double ky)
		{
			List<Entity> retVal = new List<Entity>();
			// w is half the section width. For example, SecW() = 600 with kx = 0.2 gives
			// 600/2000*0.2 = 0.06.
			double w = per.SecExist.SecW()/2000.0*kx;
			double curry = 0;
			if (per.ProfPos.H1!=null) curry = per.ProfPos.H1.H*ky;
			foreach (TrbString tr in per.SecExist.RecTrubs)
			{
				double currX = per.ProfPos.x-w;
				double aw = tr.W()/1000.0*kx;
				// Rows start at the left edge by default. "R" puts the row against the right edge,
				// and "C" centres it on ProfPos.x.
				if (tr.aligment=="R")
					currX = per.ProfPos.x+w-aw;
				if (tr.aligment=="C")
					currX = per.ProfPos.x-aw/2;
				double maxd = tr.MaxD();
				foreach (PipePos  pp in tr.trubs)
				{
					double d1 = pp.diam/2000.0*kx;
					double d2 = pp.diam/2000.0*ky;
					// The larger scaled radius becomes the major axis and the smaller one sets the
					// ratio, which keeps the ratio at or below 1.
					double d = Math.Max(d1,d2);
					double smalld = Math.Min(d1,d2);
					Vector3d r = new Vector3d(0,d,0);
					Vector3d ax = Vector3d.ZAxis;
					Vector3d majAx = d1>d2 ? d*Vector3d.XAxis : d*Vector3d.YAxis;
					double ratio = smalld/d;
					piket p1 = new piket(currX+d1,curry+d2,null,null,null,null);
					Ellipse e = new Ellipse(new Point3d(p1.x,p1.y,0),ax,majAx,
					                        ratio,
					                        0,
					                        0);
					add_Ent(e);
					// The next pipe starts after this pipe's full scaled width plus its own
					// offsetX gap.
					currX+=2*d1+pp.offsetX/1000.0*kx;
				}
				// Each row raises the baseline by its h plus the largest diameter in the row, so
				// rows do not overlap.
				curry += (tr.h+maxd)/1000.0*ky;
			}
			return retVal;
		}

		/// <summary>
		/// Возвращает отметку сечения трассы
		/// </summary>
		/// <param name="pik">Точка</param>
		/// <param name="zem">Точки земли</param>
		/// <returns>Отметка или null</returns>
		public static piket Get_H_By_Pnt(piket pik,arrPikets zem)
		{
			if (zem == null) return null;
			// If the point falls inside more than one triangle, the first one found is used.
			List<piket> findU = zem.FindAll(x => x.InTreang(pik));
			if (findU == null) return null;
			if (findU.Count == 0) return null;
			return findU[0].tGeth(pik);
		}
		public static void GET_BASSEIN_AREA(Trassa trs)
		{
			Document doc = Application.DocumentManager.MdiActiveDocument;
			foreach (Communic comm in trs.Trubs)
			{
				Entity bassseinPoly = null;
				comm.Bassein_Area=0;
				get_obj_ByHandle(comm.Bassein_ID,doc,ref bassseinPoly);
				if (bassseinPoly!=null)
					if (bassseinPoly is Polyline)
						comm.Bassein_Area=Math.Round((bassseinPoly as Polyline).Area/10000,4);
			}
		}
		/// <summary>
		/// Конвертирует Point3d в Point2d
		/// </summary>
		/// <param name="p"></param>
		/// <returns></returns>
		public static Point2d Pnt3dToPnt2d(Point3d p)
		{
			return new Point2d(p.X,p.Y);
		}
		/// <summary>
		/// Function to take all internal blocks to current drawing
		/// </summary>
		/// <param name="destDb">
		/// Current Drawing 
		/// </param>
		/// <param name="sourceFileName">
		/// Drawing to import blocks
		/// </param>
		/// <returns>
		/// true or false
		/// </returns>
		public static bool ImportBlocksFromFile_C(Database destDb,string sourceFileName)
		{
			if (!System.IO.File.Exists(sourceFileName))
				return false;
			Database sourceDb = new Database(false, true);
			try
			{
				sourceDb.ReadDwgFile(sourceFileName, System.IO.FileShare.Read, true, "");
				ObjectIdCollection blockIds = new ObjectIdCollection();
				Autodesk.AutoCAD.DatabaseServices.TransactionManager tm = sourceDb.TransactionManager;
				using (Transaction myT = tm.StartTransaction())
				{
					BlockTable bt = (BlockTable)tm.GetObject(sourceDb.BlockTableId, OpenMode.ForRead, false);
					foreach (ObjectId btrId in bt)
					{
						BlockTableRecord btr = (BlockTableRecord)tm.GetObject(btrId, OpenMode.ForRead, false);
						// Anonymous blocks and layout blocks (model and paper space) are left out,
						// so only named user blocks are copied.
						if (!btr.IsAnonymous && !btr.IsLayout)
							blockIds.Add(btrId);
						btr.Dispose();
					}
					myT.Commit();
				}
				IdMapping iMap = new IdMapping();
				// Replace overwrites block definitions in destDb that have the same name as a
				// block in the source file. The source database is disposed on both the success
				// path and the failure path.
				sourceDb.WblockCloneObjects(blockIds, destDb.BlockTableId, iMap,
				                            DuplicateRecordCloning.Replace, false);
				sourceDb.Dispose();
				return true;
			}
			catch
			{
				sourceDb.Dispose();
				return false;
			}
		}		
		/// <summary>
		/// Ids are collected in the same order the entities are appended. Null entries are skipped
		/// and add no id.
		/// </summary>
		public static void add_Ents_ids(List<Entity> ents,ref List<ObjectId> _ids,bool WithMsg = false)
		{
			try
			{
				Document doc = Application.DocumentManager.MdiActiveDocument;
				Database db = doc.Database;
				using (doc.LockDocument())
				{
					using (Transaction tx = db.TransactionManager.StartTransaction())
					{
						BlockTable bt =
							tx.GetObject(db.BlockTableId, OpenMode.ForWrite) as BlockTable;
						BlockTableRecord btr =
							tx.GetObject(bt[BlockTableRecord.ModelSpace],
							             OpenMode.ForWrite) as BlockTableRecord;
						foreach (Entity ent in ents) {
							if (ent != null) {
								ObjectId id =
									btr.AppendEntity(ent);
								_ids.Add(id);
								tx.AddNewlyCreatedDBObject(ent, true);
							}
						}
						tx.Commit();
					}
				}
			}
			catch(System.Exception e)
			{
				if (WithMsg)
				{
					MessageBox.Show("Ошибка добавления элементов\n" + e.Message);
				}
			}
		}
		/// <summary>
		/// Функция записи XRecord в объект
		/// </summary>
		/// <param name="H">
		/// хэндл объекта
		/// </param>
		/// <param name="dataType">
		/// массив типов данных
		/// </param>
		/// <param name="data">
		/// данные
		/// </param>
		/// <param name="doc">
		/// документ
		/// </param>
		public static void acadnet_primitive_write_Xdata(string H, int[] dataType, object[] data, ref Document doc)
		{
			Autodesk.AutoCAD.DatabaseServices.Database db = doc.Database;
			using (doc.LockDocument())
			{
				using (Transaction tx = db.TransactionManager.StartTransaction())
				{
					try
					{
						//Handle->ObjectID
						long iL = Convert.ToInt64(H, 16);
						Handle h = new Handle(iL);
						ObjectId id = db.GetObjectId(false, h, 0);

						DBObject obj = tx.GetObject(id, OpenMode.ForWrite, false, false);
						ResultBuffer rb = new ResultBuffer();
						for (int i = 0; i <= data.Length - 1; i++)
						{
							rb.Add(new TypedValue(dataType[i], data[i]));
						}
						string s = (string)data[0];
						// The application name is registered before XData is assigned, because
						// AutoCAD rejects XData whose application is not in the RegApp table.
						acadnet_Table_AddRegAppRec(s, ref doc);
						if (!obj.IsWriteEnabled) obj.UpgradeOpen();
						obj.XData = rb;
					}
					catch
					{
					}
					tx.Commit();
				}
			}
		}
		/// <summary>
		/// Функция создания AppID
		/// </summary>
		/// <param name="name">
		/// имя AppID таблицы
		/// </param>
		/// <param name="doc">
		/// документ
		/// </param>
		public static void acadnet_Table_AddRegAppRec(string name, ref Document doc)
		{
			// Get the current document and database, and start a transaction
			Autodesk.AutoCAD.DatabaseServices.Database db = doc.Database;
			using (doc.LockDocument())
			{
				using (Transaction tx = db.TransactionManager.StartTransaction())
				{
					// Open the Registered Application table for read
					RegAppTable rat = (RegAppTable)tx.GetObject(db.RegAppTableId, OpenMode.ForRead, false);

					// Check to see if the registered application name exists
					if (!rat.Has(name))
					{
						// Upgrade the table for write.
						rat.UpgradeOpen();

						// Create the regapp table record.
						RegAppTableRecord ratr = new RegAppTableRecord();
						ratr.Name = name;

						// Add the new regapp table record to the regapp table and the transaction.
						rat.Add(ratr);
						tx.AddNewlyCreatedDBObject(ratr, true);
					}
					// Commit and dispose the transaction.
					tx.Commit();
				}
			}
		}
		/// <summary>
		/// The test uses the centre of e's extents with strict comparisons, so a centre lying
		/// exactly on the rectangle's edge counts as outside.
		/// </summary>
		public static bool InRect(Entity rect,Entity e)
		{
			Extents3d rectSize = rect.GeometricExtents;
			Point3d pCent = get_ent_center(e);
			if (pCent.X>rectSize.MinPoint.X && pCent.X<rectSize.MaxPoint.X
			    && pCent.Y>rectSize.MinPoint.Y && pCent.Y<rectSize.MaxPoint.Y)
				return true;
			return false;
		}
		public static void get_obj_ByID(ObjectId id, Document doc, ref Entity ent)
		{
			try
			{
				using (DocumentLock Mylock = doc.LockDocument())
				{
					Transaction tx = doc.Database.TransactionManager.StartTransaction();
					using (tx)
					{
						ent = (Entity)tx.GetObject(id, OpenMode.ForRead);
						tx.Commit();
					}
				}
			}
			catch {}
		}
		[CommandMethod("PSM_KOLTLOVAN_INFO_TOPLAN")]
		public static void COMM_KOLTLOVAN_INFO_TOPLAN()
		{
            psm_connamds_F.KOLTLOVAN_INFO_TOPLAN(psm_Vars.ActiveTrassa);
		}
		[CommandMethod("PSM_PL_PLUS")]
		public static void COMM_POLY_PLUS()
		{
			Entity ent1 = null;
			Entity ent2 = null;
			bool ret1 = false;
			bool ret2 = false;
			get_ent("poly_1",out ret1,out ent1);
			get_ent("poly_2",out ret2,out ent2);
			if (!ret1 || !ret2) return;
			acadnet_poly_add_vertex(ent1 as Polyline,ent2 as Polyline);
		}
		/// <summary>
		/// Appends padd's vertices after pl's last vertex and skips padd vertex 0. For example, pl
		/// with 3 vertices and padd with 4 places padd points 1..3 at indexes 3..5 with their
		/// bulges.
		/// </summary>
		public static void acadnet_poly_add_vertex(Polyline pl,Polyline padd)
		{
			Document doc = Application.DocumentManager.MdiActiveDocument;
			if (doc == null) return;
			Database db = doc.Database;
			int lastVert = pl.NumberOfVertices;
			using (doc.LockDocument())
			{
				using (Transaction tx = db.TransactionManager.StartTransaction())
				{
					// pl is reopened for write through its ObjectId, so it must already be in the
					// current database.
					pl = (Polyline)(tx.GetObject(pl.ObjectId,OpenMode.ForWrite));
					for (int i=1;i<padd.NumberOfVertices;i++)
						pl.AddVertexAt(lastVert+i-1,padd.GetPoint2dAt(i),padd.GetBulgeAt(i),0,0);
					tx.Commit();
				}
			}
		}
		/// <summary>
		/// Функция выдачи объекта по Handle
		/// </summary>
		/// <param name="H">
		/// Handle
		/// </param>
		/// <param name="doc">
		/// Текущий Документ
		/// </param>
		/// <param name="ent">
		/// Найденный элемент
		/// </param>		
		public static void get_obj_ByHandle(string H, Document doc, ref Entity ent)
		{
			using (DocumentLock Mylock = doc.LockDocument())
			{
				Transaction tx = doc.Database.TransactionManager.StartTransaction();
				using (tx)
				{
					try
					{
						long iL = Convert.ToInt64(H, 16);
						Handle h1 = new Handle(iL);
						ObjectId id = doc.Database.GetObjectId(false, h1, 0);
						ent = (Entity)tx.GetObject(id, OpenMode.ForRead);
					}
					catch { }
					tx.Commit();
				}
			}
		}
		/// <summary>
		/// Функция возвращает объект по его хэндлу из База данных
		/// </summary>
		/// <param name="H"></param>
		/// <param name="db"></param>
		/// <param name="ent"></param>
		public static void get_obj_ByHandle(string H, Database db, ref Entity ent)
		{
			try
			{
				using (Transaction tx = db.TransactionManager.StartTransaction())
				{
					//Handle->ObjectID
					long iL = Convert.ToInt64(H, 16);
					Handle h = new Handle(iL);
					ObjectId id = db.GetObjectId(false, h, 0);
					ent = (Entity)tx.GetObject(id, OpenMode.ForRead);
					tx.Commit();
				}
			}
			catch {}
		}
#if GEO_SKV // sorting helpers of milevo/GEO_SKV.cs, which is out of the build
		/// <summary>
		/// Hoare quicksort on pCnt.Y, in place over the inclusive range _First..Last. Call it with
		/// 0 and Count-1. An empty list throws on the pivot index. Equal keys can change their
		/// order.
		/// </summary>
		public static void SortSloyY(ref List<GEO_SLOY> elem,int _First,int Last)
		{
			int i = _First;
			int j = Last;
			GEO_SLOY opor = elem[(_First + Last) / 2];
			do
			{
				while (elem[i].pCnt.Y < opor.pCnt.Y) i++;
				while (elem[j].pCnt.Y > opor.pCnt.Y) j--;
				if (i <= j)
				{
					GEO_SLOY tmp = elem[i];
					elem[i] = elem[j];
					elem[j] = tmp;
					i++;
					j--;
				}
			}
			while (i <= j);
			if (_First < j)
				SortSloyY(ref elem, _First, j);
			if (i < Last)
				SortSloyY(ref elem, i, Last);
		}
		/// <summary>
		/// The same in-place quicksort as SortSloyY, but keyed on num.
		/// </summary>
		public static void SortN(ref List<GEO_SKV> elem,int _First,int Last)
		{
			int i = _First;
			int j = Last;
			GEO_SKV opor = elem[(_First + Last) / 2];
			do
			{
				while (elem[i].num < opor.num) i++;
				while (elem[j].num > opor.num) j--;
				if (i <= j)
				{
					GEO_SKV tmp = elem[i];
					elem[i] = elem[j];
					elem[j] = tmp;
					i++;
					j--;
				}
			}
			while (i <= j);
			if (_First < j)
				SortN(ref elem, _First, j);
			if (i < Last)
				SortN(ref elem, i, Last);
		}

#endif
		/// <summary>
		/// Appends clones of ents to the named block definition. The caller keeps ownership of the
		/// originals, which are never added to the database. An empty list returns before anything
		/// is locked or opened. Errors are swallowed and the transaction still commits.
		/// </summary>
		public static void acadnet_add_entity_to_DataBase(Document doc, Database db, string BlockName, List<Entity> ents) {
			if (ents.Count==0) return;
			using (doc.LockDocument())
			{
				using (Transaction tx = db.TransactionManager.StartTransaction()) {
					try
					{
						BlockTable bt =
							(BlockTable)tx.GetObject(db.BlockTableId, OpenMode.ForWrite);
						BlockTableRecord btr =
							(BlockTableRecord)tx.GetObject(bt[BlockName], OpenMode.ForWrite, false);
						foreach (Entity ent in ents) {
							Entity en = ent.Clone() as Entity;
							btr.AppendEntity(en);
							tx.AddNewlyCreatedDBObject(en, true);
						}
					}
					catch {
					}
					tx.Commit();
				}
			}
		}
		/// <summary>
		/// функция проверки существования блока с даным именем в базе данных чертежа
		/// </summary>
		/// <param name="bName">
		/// имя блока
		/// </param>
		/// <param name="id">
		/// объект блока в базе данных dwg/dxf файла
		/// </param>
		/// <returns>
		/// если существует
		/// true 
		/// иначе 
		/// false
		/// </returns>
		public static bool acadnet_isDescBlock(string bName, ref ObjectId id)
		{
			bool ret = false;
			Document doc = Application.DocumentManager.MdiActiveDocument;
			if (doc == null) return false;
			Database db = doc.Database;
			using (doc.LockDocument())
			{
				using (Transaction tx = db.TransactionManager.StartTransaction())
				{
					BlockTable bt = tx.GetObject(db.BlockTableId, OpenMode.ForRead) as BlockTable;
					ret = bt.Has(bName);
					if (ret)
					    id = bt[bName];
					tx.Commit();
				}
			}
			return ret;
		}
		/// <summary>
		/// Функция добавления блока по его имени
		/// </summary>
		/// <param name="bName">
		/// Имя блока
		/// </param>
		/// <param name="id">
		/// ObjectId блока в базе данных dwg/dxf файла
		/// </param>
		/// <param name="filter">
		/// нужно ли искать блок, содержащий строку, переданную в bname по фильтру
		/// </param>
		/// <returns>
		/// Если успешно блок добавлен
		/// true 
		/// иначе 
		/// false
		/// </returns>
		public static bool acadnet_Blocks_AddByName_(string bName, ref ObjectId id, bool filter)
		{
			bool ret=false;
			Document doc = Application.DocumentManager.MdiActiveDocument;
			if (doc==null) return false;
			Database db = doc.Database;
			using (doc.LockDocument())
			{
				using (Transaction tx = db.TransactionManager.StartTransaction())
				{
					BlockTableRecord btr = new BlockTableRecord();
					btr.Name = bName;
					BlockTable bt = tx.GetObject(db.BlockTableId, OpenMode.ForWrite) as BlockTable;
					// For a null or blank name nothing is done, and the method returns false.
					if (bName!=null)
						if (bName.Trim()!="")
						{
							try {
								// In filter mode nothing is created. The first block whose name
								// contains bName, case-sensitive, is returned.
								if (filter)
								{
									//ищем блок, в котором содержится bName
									foreach (ObjectId oid in bt)
									{
										DBObject btro = (DBObject)tx.GetObject(oid,OpenMode.ForRead);
										if (btro != null)
											if ((btro as BlockTableRecord).Name.IndexOf(bName)!=-1) {
												id = oid;
												ret = true;
												break;
											}
									}
								}
								else {
									if (!bt.Has(bName)) {
										id = bt.Add(btr);
										tx.AddNewlyCreatedDBObject(btr, true);
										ret = true;
									}
									else {
										id=bt[bName];
										ret = true;
									}
								}
							}
							catch {
								ret = false;
							}
						}
					tx.Commit();
				}
			}
			return ret;
		}
		/// <summary>
		/// Функция возврата коллекии эл-ов, расположенных на запрашиваемом слое
		/// </summary>
		/// <param name="Layer"></param>
		/// <param name="list"></param>
		/// <param name="OnlyPolyLine"></param>
		public static void get_Ents_criteria(string Layer,ref List<Entity> list,bool OnlyPolyLine)
		{
			Document doc = Application.DocumentManager.MdiActiveDocument;
			Database db = HostApplicationServices.WorkingDatabase;
			using (Transaction tx = db.TransactionManager.StartTransaction())
			{
				BlockTableRecord btr =
					(BlockTableRecord)tx.GetObject(SymbolUtilityServices.
					                               GetBlockModelSpaceId(db),
					                               OpenMode.ForRead);
				foreach (ObjectId id in btr)
				{
					Entity ent = (Entity)tx.GetObject(id, OpenMode.ForRead);
					if (OnlyPolyLine)
					{
						if (ent is Polyline)
						{
							// Layer names are compared without regard to case.
							if (ent.Layer.ToUpper() == Layer.ToUpper())
								list.Add(ent);
						}
					}
					else
					{
						if (ent.Layer.ToUpper() == Layer.ToUpper())
							list.Add(ent);
					}
				}
				tx.Commit();
			}
		}
		/// <summary>
		/// Функция возврата коллекии эл-ов заданого DXF типа
		/// </summary>
		/// <param name="typeObj"></param>
		/// <param name="list"></param>
		public static void get_Ents_criteria_type(string typeObj,ref List<Entity> list)
		{
			Document doc = Application.DocumentManager.MdiActiveDocument;
			Database db = HostApplicationServices.WorkingDatabase;
			using (Transaction tx = db.TransactionManager.StartTransaction())
			{
				BlockTableRecord btr =
					(BlockTableRecord)tx.GetObject(SymbolUtilityServices.
					                               GetBlockModelSpaceId(db),
					                               OpenMode.ForRead);
				foreach (ObjectId id in btr)
				{
					Entity ent = (Entity)tx.GetObject(id, OpenMode.ForRead);
					if (ent.GetRXClass().DxfName.ToUpper() == typeObj.ToUpper())
						list.Add(ent);
				}
				tx.Commit();
			}
		}
		public static void get_Ents_criteria_type_layer(string typeObj,string L,ref List<Entity> list)
		{
			Document doc = Application.DocumentManager.MdiActiveDocument;
			Database db = HostApplicationServices.WorkingDatabase;
			using (Transaction tx = db.TransactionManager.StartTransaction())
			{
				BlockTableRecord btr =
					(BlockTableRecord)tx.GetObject(SymbolUtilityServices.
					                               GetBlockModelSpaceId(db),
					                               OpenMode.ForRead);
				foreach (ObjectId id in btr)
				{
					Entity ent = (Entity)tx.GetObject(id, OpenMode.ForRead);
					// The type match ignores case, but the layer match is exact.
					if (ent.GetRXClass().DxfName.ToUpper() == typeObj.ToUpper())
						if (ent.Layer == L)
					{
						if (psm_Vars.AsCloneAcadEntity)
							ent=ent.Clone() as Entity;
						list.Add(ent);
					}
				}
				tx.Commit();
			}
		}
		/// <summary>
		/// Функция возврата коллекии вставок заданого блока (с необязательным фильтром по слою) в пространстве Model
		/// </summary>
		/// <param name="blockName"></param>
		/// <param name="Lst"></param>
		/// <param name="blk"></param>
		/// <param name="Layer"></param>
		public static void get_Ents_criteria_block(string blockName,
		                                           ref List<Entity> Lst,
		                                           ref Entity blk,string Layer="")
		{
			blockName = blockName.ToUpper().Trim();
			Document doc = Application.DocumentManager.MdiActiveDocument;
			Database db = HostApplicationServices.WorkingDatabase;
			if (doc == null) return;
			using (doc.LockDocument())
			{
				using (Transaction tx = db.TransactionManager.StartTransaction())
				{
					BlockTableRecord btr =
						(BlockTableRecord)tx.GetObject(SymbolUtilityServices.
						                               GetBlockModelSpaceId(db),
						                               OpenMode.ForRead);
					foreach (ObjectId id in btr)
					{
						Entity ent = (Entity)tx.GetObject(id, OpenMode.ForRead);
						if (ent is BlockReference)
						{
							string NameBlk=(ent as BlockReference).Name.ToUpper().Trim();
							// The match is a case-insensitive substring test on the block name, so
							// "PIT" also matches "PIT_2".
							if (NameBlk.IndexOf(blockName) != -1)
							{
								// blk gets the first name match, even if it is on another layer.
								// Lst gets only the matches that pass the layer filter.
								if (blk==null) blk = ent;
								if (Layer=="")
								{
									Lst.Add(ent);
								}
								else
								{
									if (ent.Layer == Layer)
									{
										Lst.Add(ent);
									}
								}
							}
						}
					}
					tx.Commit();
				}
			}
		}
		/// <summary>
		/// Функция возвращает исходное имя блока
		/// </summary>
		/// <param name="blkRef">
		/// Вставка блока
		/// </param>
		/// <returns>
		/// Исходное имя
		/// </returns>
		public static string OriginalNameBlock(BlockReference blkRef)
		{
			Document doc =Application.DocumentManager.MdiActiveDocument;
			Autodesk.AutoCAD.DatabaseServices.Database db=doc.Database;
			using (Transaction tx = db.TransactionManager.StartTransaction())
			{
				BlockReference blk = null;
				try
				{
					blk = tx.GetObject(blkRef.ObjectId, OpenMode.ForRead) as BlockReference;
				}
				catch {}
				if (blk!=null)
				{
					BlockTableRecord fileBlock = null;
					// For dynamic blocks, the name is taken from the dynamic definition rather
					// than from the anonymous record the reference points to.
					if (blk.IsDynamicBlock)
						fileBlock = tx.GetObject(blk.DynamicBlockTableRecord, OpenMode.ForRead) as BlockTableRecord;
					else
						fileBlock = tx.GetObject(blk.BlockTableRecord, OpenMode.ForRead) as BlockTableRecord;
					if (fileBlock!=null)
						return fileBlock.Name;
				}
				tx.Commit();
			}
			return "";
		}
		public static string OriginalNameBlock(BlockReference blkRef,Transaction tx)
		{
			BlockReference blk = tx.GetObject(blkRef.ObjectId, OpenMode.ForRead) as BlockReference;
			BlockTableRecord fileBlock = null;
			if (blk.IsDynamicBlock)
				fileBlock = tx.GetObject(blk.DynamicBlockTableRecord, OpenMode.ForRead) as BlockTableRecord;
			else
				fileBlock = tx.GetObject(blk.BlockTableRecord, OpenMode.ForRead) as BlockTableRecord;
			if (fileBlock!=null)
				return fileBlock.Name;
			else
				return "";
		}
		public static void get_Ents_criteria_block_ByOrigName(string name,
		                                           ref List<Entity> Lst)
		{
			Document doc = Application.DocumentManager.MdiActiveDocument;
			Database db = HostApplicationServices.WorkingDatabase;
			if (doc == null) return;
			using (doc.LockDocument())
			{
				using (Transaction tx = db.TransactionManager.StartTransaction())
				{
					BlockTableRecord btr =
						(BlockTableRecord)tx.GetObject(SymbolUtilityServices.
						                               GetBlockModelSpaceId(db),
						                               OpenMode.ForRead);
					foreach (ObjectId id in btr)
					{
						Entity ent = (Entity)tx.GetObject(id, OpenMode.ForRead);
						if (ent is BlockReference)
						{
							string NameBlk=OriginalNameBlock(ent as BlockReference,tx);
							// The comparison here is exact and case-sensitive, unlike the
							// substring search in get_Ents_criteria_block.
							if (NameBlk==name)
								Lst.Add(ent);
						}
					}
					tx.Commit();
				}
			}
		}
		/// <summary>
		/// Функция добавления объекта в Заливку
		/// </summary>
		/// <param name="idHatch">
		/// ObjectId заливки Hatch
		/// </param>
		/// <param name="IdObj">
		/// ObjectId добавляемого объкта Entity (к примеру Circle/Ellipse)
		/// </param>
		public static void acadnet_Hath_Obj_ByID(ObjectId idHatch,ObjectId IdObj)
		{
			Document doc = Application.DocumentManager.MdiActiveDocument;
			if (doc == null) return;
			Database db = doc.Database;
			using (Transaction tx = db.TransactionManager.StartTransaction())
			{
				Hatch ofSet_b = (Hatch)tx.GetObject(idHatch, OpenMode.ForWrite);
				// Associativity is switched off before loops are changed by hand.
				ofSet_b.Associative = false; //Разобрать
				ObjectIdCollection ids = new ObjectIdCollection();
				ids.Add(IdObj);
				ofSet_b.AppendLoop(HatchLoopTypes.Default, ids);
				tx.Commit();
			}
		}
		/// <summary>
		/// Функция добавления Polyline, содержащая участки ДИ к Hatch
		/// </summary>
		/// <param name="idHatch"></param>
		/// <param name="pl"></param>
		public static void acadnet_Hath_LoopsObj_ByID(ObjectId idHatch,Polyline pl,HatchLoopTypes mode,bool withRemoverK=true)
		{
			Document doc = Application.DocumentManager.MdiActiveDocument;
			if (doc == null) return;
			int KSafe = 0;
			using (doc.LockDocument())
			{
				Database db = doc.Database;
				using (Transaction tx = db.TransactionManager.StartTransaction())
				{
					Hatch ofSet_b = (Hatch)tx.GetObject(idHatch, OpenMode.ForWrite);
					ofSet_b.Associative = false; //Разобрать
					Point2dCollection PlPoints = new Point2dCollection();
					DoubleCollection PlBulg = new DoubleCollection();
					for (int i=0;i<pl.NumberOfVertices;i++)
					{
						PlPoints.Add(pl.GetPoint2dAt(i));
						PlBulg.Add(pl.GetBulgeAt(i));
					}
					//Initial RemoveLoopAt
					if (withRemoverK) {
						while (true)
						{
							try {
								ofSet_b.RemoveLoopAt(0);
								KSafe++;
							}
							catch{
								break;
							}
						}}
					// The bulges are taken vertex by vertex from pl, so arc segments of the
					// polyline keep their shape in the hatch loop.
					ofSet_b.AppendLoop(mode, PlPoints, PlBulg);
					ofSet_b.EvaluateHatch(true);
					tx.Commit();
				}
			}
		}
		/// <summary>
		/// Функция редактирования вершин entity запись новой вершины
		/// </summary>
		/// <param name="h"></param>
		/// <param name="indexVertex"></param>
		/// <param name="newPnt"></param>
		public static bool SetVertex_EntByHandle(string h,int indexVertex,Point2d newPnt)
		{
			if (h!=null)
				if (h!="")
			{
				Document doc = Application.DocumentManager.MdiActiveDocument;
				long iL = Convert.ToInt64(h, 16);
				Handle h1 = new Handle(iL);
				ObjectId id = doc.Database.GetObjectId(false, h1, 0);
				return SetVertex_EntById(id,indexVertex,newPnt);
			}
			return false;
		}
		/// <summary>
		/// Функция редактирования вершин entity запись новой вершины
		/// </summary>
		/// <param name="id"></param>
		/// <param name="indexVertex"></param>
		/// <param name="newPnt"></param>
		public static bool SetVertex_EntById(ObjectId id,int indexVertex,Point2d newPnt)
		{
			bool ret = false;
			try
			{
				Document doc = Application.DocumentManager.MdiActiveDocument;
				Database db = doc.Database;
				using (doc.LockDocument())
				{
					using (Transaction tx = db.TransactionManager.StartTransaction())
					{
						BlockTable bt =
							(BlockTable)tx.GetObject(db.BlockTableId, OpenMode.ForWrite);
						BlockTableRecord btr =
							(BlockTableRecord)tx.GetObject(bt[BlockTableRecord.ModelSpace],
							                               OpenMode.ForWrite);
						object obj = tx.GetObject(id, OpenMode.ForWrite,false,true);
						if (obj != null)
						{
							if (obj is Polyline)
							{
							    Polyline pl = obj as Polyline;
							    Point2d oldPoint = pl.GetPoint2dAt(indexVertex);
							    // Returns true only when the vertex really moved. An identical
							    // point, a non-polyline or any exception gives false.
							    if (oldPoint.X!=newPnt.X || oldPoint.Y!=newPnt.Y) {
								    pl.UpgradeOpen();
								    pl.SetPointAt(indexVertex,newPnt);
								    ret = true;
							    }
    							else
									ret = false;
							}
						}
						tx.Commit();
					}
				}
			}
			catch {}
			return ret;
		}
		/// <summary>
		/// Функция удаления объекта, заданному его id в текущем файле dwg
		/// </summary>
		/// <param name="id">
		/// объект в базе данных dwg/dxf файла
		/// </param>
		public static void delete_EntById(ObjectId id)
		{
			try
			{
				Document doc = Application.DocumentManager.MdiActiveDocument;
				Database db = doc.Database;
				using (doc.LockDocument())
				{
					using (Transaction tx = db.TransactionManager.StartTransaction())
					{
						BlockTable bt =
							(BlockTable)tx.GetObject(db.BlockTableId, OpenMode.ForWrite);
						BlockTableRecord btr =
							(BlockTableRecord)tx.GetObject(bt[BlockTableRecord.ModelSpace],
							                               OpenMode.ForWrite);
						object obj = tx.GetObject(id, OpenMode.ForWrite,false,true);
						if (obj != null)
						{
							Entity ent =obj as Entity;
							ent.UpgradeOpen();
							ent.Erase();
						}
						tx.Commit();
					}
				}
			}
			catch {}
		}
		/// <summary>
		/// Функция удаления объектов по списку их id в текущем файле dwg
		/// </summary>
		/// <param name="ids">
		/// лист объекта в базе данных dwg/dxf файла
		/// </param>
		public static void delete_EntByList(List<ObjectId> ids)
		{
			try
			{
				Document doc = Application.DocumentManager.MdiActiveDocument;
				Database db = doc.Database;
				using (doc.LockDocument())
				{
					using (Transaction tx = db.TransactionManager.StartTransaction())
					{
						BlockTable bt =
							(BlockTable)tx.GetObject(db.BlockTableId, OpenMode.ForWrite);
						BlockTableRecord btr =
							(BlockTableRecord)tx.GetObject(bt[BlockTableRecord.ModelSpace],
							                               OpenMode.ForWrite);
						foreach (ObjectId id in ids)
						{
							object obj = tx.GetObject(id, OpenMode.ForWrite,false,true);
							if (obj != null)
							{
								Entity ent =obj as Entity;
								ent.UpgradeOpen();
								ent.Erase();
							}
						}
						tx.Commit();
					}
				}
			}
			catch {}
		}
		public static void poly_remove_vert(ObjectId id,int index)
		{
			try
			{
				Document doc = Application.DocumentManager.MdiActiveDocument;
				Database db = doc.Database;
				using (doc.LockDocument())
				{
					using (Transaction tx = db.TransactionManager.StartTransaction())
					{
						BlockTable bt =
							(BlockTable)tx.GetObject(db.BlockTableId, OpenMode.ForWrite);
						BlockTableRecord btr =
							(BlockTableRecord)tx.GetObject(bt[BlockTableRecord.ModelSpace],
							                               OpenMode.ForWrite);
						object obj = tx.GetObject(id, OpenMode.ForWrite,false,true);
						if (obj != null)
						{
							Entity ent =obj as Entity;
							ent.UpgradeOpen();
							(ent as Polyline).RemoveVertexAt(index);
						}
						tx.Commit();
					}
				}
			}
			catch {}
		}
		/// <summary>
		/// Функция задания цвета выбранного объекта dwg/dxf по его ObjectId
		/// </summary>
		/// <param name="id"></param>
		/// <param name="color"></param>
		public static void SetColor_EntById(ObjectId id,int color)
		{
			try
			{
				Document doc = Application.DocumentManager.MdiActiveDocument;
				Database db = doc.Database;
				using (doc.LockDocument())
				{
					using (Transaction tx = db.TransactionManager.StartTransaction())
					{
						BlockTable bt =
							(BlockTable)tx.GetObject(db.BlockTableId, OpenMode.ForWrite);
						BlockTableRecord btr =
							(BlockTableRecord)tx.GetObject(bt[BlockTableRecord.ModelSpace],
							                               OpenMode.ForWrite);
						object obj = tx.GetObject(id, OpenMode.ForWrite,false,true);
						if (obj != null)
						{
							Entity ent =obj as Entity;
							if (!ent.IsWriteEnabled) ent.UpgradeOpen();
							ent.ColorIndex = color;
						}
						tx.Commit();
					}
				}
			}
			catch {}
		}
		public static bool cross_ent(Entity e1,Entity e2)
		{
			Point3dCollection p3dcoll = new Point3dCollection();
			// Only points lying on both entities count, with no extension of either one.
			e1.IntersectWith(e2,Intersect.OnBothOperands,new Plane(),p3dcoll,IntPtr.Zero,IntPtr.Zero);
			return p3dcoll.Count>0;
		}
		public static bool cross_ent_pnt(Entity e1,Entity e2,ref Point3d pnt)
		{
			if (e1==null ||e2==null) return false;
			Point3dCollection p3dcoll = new Point3dCollection();
			e1.IntersectWith(e2,Intersect.OnBothOperands,new Plane(),p3dcoll,IntPtr.Zero,IntPtr.Zero);
			if (p3dcoll.Count>0) {
				pnt = p3dcoll[0];
				return true;
			}
			return false;
		}
		public static bool cross_ent_pnts(Entity e1,Entity e2,ref Point3dCollection p3dcoll)
		{
			if (e1==null ||e2==null) return false;
			e1.IntersectWith(e2,Intersect.OnBothOperands,new Plane(),p3dcoll,IntPtr.Zero,IntPtr.Zero);
			try {
				return (p3dcoll.Count>0);
			}
			catch {
				return false;
			}
		}
		/// <summary>
		/// Функция задания скэйла выбранного объекта dwg/dxf по его ObjectId
		/// Если нужно определить центр объекта по одного из его вершин
		/// Заполняется поле vert на индекс необходимой вершины
		/// </summary>
		/// <param name="id"></param>
		/// <param name="val"></param>
		public static void SetScale_EntById(ObjectId id,double val,int vert=-1)
		{
			try
			{
				Document doc = Application.DocumentManager.MdiActiveDocument;
				Database db = doc.Database;
				using (doc.LockDocument())
				{
					using (Transaction tx = db.TransactionManager.StartTransaction())
					{
						BlockTable bt =
							(BlockTable)tx.GetObject(db.BlockTableId, OpenMode.ForWrite);
						BlockTableRecord btr =
							(BlockTableRecord)tx.GetObject(bt[BlockTableRecord.ModelSpace],
							                               OpenMode.ForWrite);
						object obj = tx.GetObject(id, OpenMode.ForWrite,false,true);
						if (obj != null)
						{
							Entity ent =obj as Entity;
							double xFixed;
							double yFixed;
							// With a valid vertex index above 0, the polyline is scaled about that
							// vertex. Otherwise, including vertex 0 and indexes out of range, it
							// is scaled about the centre of its extents.
							if (ent is Polyline && vert>0) {
								try {
									xFixed = (ent as Polyline).GetPoint2dAt(vert).X;
									yFixed = (ent as Polyline).GetPoint2dAt(vert).Y;
								}
								catch {
									Extents3d ext=ent.GeometricExtents;
									// This is the midpoint of the extents box.
									xFixed = ext.MinPoint.X+Math.Abs(ext.MinPoint.X-ext.MaxPoint.X)/2;
									yFixed = ext.MinPoint.Y+Math.Abs(ext.MinPoint.Y-ext.MaxPoint.Y)/2;
								}
							}
							else
							{
								Extents3d ext=ent.GeometricExtents;
								xFixed = ext.MinPoint.X+Math.Abs(ext.MinPoint.X-ext.MaxPoint.X)/2;
								yFixed = ext.MinPoint.Y+Math.Abs(ext.MinPoint.Y-ext.MaxPoint.Y)/2;
							}
							Point3d fixedPoint = new Point3d(xFixed,yFixed,0);
							Matrix3d mat3d = Matrix3d.Scaling(val,fixedPoint);
							ent.TransformBy(mat3d);

						}
						tx.Commit();
					}
				}
			}
			catch {}
		}
		/// <summary>
		/// Функция задания  точки одной из сторон трубы
		/// </summary>
		/// <param name="id"></param>
		/// <param name="setP">
		/// значине устанавливаемой точки
		/// </param>
		/// <param name="StartPnt">
		///  true - начальная точка 
		///  false - конечная точка
		/// </param>
		public static void SetPoint_Line_ByID(ObjectId id,Point3d setP,bool StartPnt)
		{
			try
			{
				Document doc = Application.DocumentManager.MdiActiveDocument;
				Database db = doc.Database;
				using (doc.LockDocument())
				{
					using (Transaction tx = db.TransactionManager.StartTransaction())
					{
						BlockTable bt =
							(BlockTable)tx.GetObject(db.BlockTableId, OpenMode.ForWrite);
						BlockTableRecord btr =
							(BlockTableRecord)tx.GetObject(bt[BlockTableRecord.ModelSpace],
							                               OpenMode.ForWrite);
						object obj = tx.GetObject(id, OpenMode.ForWrite,false,true);
						if (obj != null)
						{
							Line l = obj as Line;
							if (StartPnt)
								l.StartPoint = setP;
							else
								l.EndPoint = setP;
						}
						tx.Commit();
					}
				}
			}
			catch {}
		}
		/// <summary>
		/// Функция задания цвета выбранного объекта EntityByID
		/// </summary>
		/// <param name="id"></param>
		/// <param name="color"></param>
		public static void SetColor_ByID(ObjectId id,int color)
		{
			try
			{
				Document doc = Application.DocumentManager.MdiActiveDocument;
				Database db = doc.Database;
				using (doc.LockDocument())
				{
					using (Transaction tx = db.TransactionManager.StartTransaction())
					{
						BlockTable bt =
							(BlockTable)tx.GetObject(db.BlockTableId, OpenMode.ForWrite);
						BlockTableRecord btr =
							(BlockTableRecord)tx.GetObject(bt[BlockTableRecord.ModelSpace],
							                               OpenMode.ForWrite);
						object obj = tx.GetObject(id, OpenMode.ForWrite,false,true);
						if (obj != null)
						{
							Entity ent =obj as Entity;
							ent.ColorIndex = color;
						}
						tx.Commit();
					}
				}
			}
			catch {}
		}
		/// <summary>
		/// Функция формирования форматированного текста MText с индексами (части текста между '^')
		/// </summary>
		/// <param name="oldTxt"></param>
		/// <param name="HSubStr"></param>
		public static string CreateTextforMText(string oldTxt,string HSubStr,bool SubModeDwn)
		{
			try
			{
				string[] sp = oldTxt.Split(new char[]{'^'});
				// Text between '^' characters is turned into stacked MText parts, and the
				// surrounding text stays plain. For example, "Pk^1^" splits into "Pk", "1" and "".
				// Only odd-indexed pieces are stacked. The setting decides whether the '^' stack
				// marker goes after or before the stacked text. The input is returned unchanged if
				// formatting throws.
				string retStr = "\\A1;";
				for (int i=0;i<sp.Length;i++)
				{
					// Even indexes are always outside the '^' pairs. An unpaired trailing '^'
					// makes the last piece stacked.
					if (i % 2==0)
						retStr+="\\Q15;\\W0.7;"+sp[i];
					else {
						if (psm_Vars.psmSettings.Oforml_Out_pik_mode!="Надстрочный")
							retStr+="{\\Q15;\\W0.7;\\H"+HSubStr+"x;\\S"+sp[i]+"^;}";
						else
							retStr+="{\\Q15;\\W0.7;\\H"+HSubStr+"x;\\S^"+sp[i]+";}";
					}
				}
				return retStr;
			}
			catch
			{
				return oldTxt;
			}
		}
		/// <summary>
		/// функция редактирования текста мультистрелки
		/// </summary>
		/// <param name="id">
		/// ObjectId редактируемоей мультистрелки
		/// </param>
		/// <param name="txt">
		/// редактируемый текст мультистрелки
		/// </param>
		/// <returns>
		/// true при удачном выполнении, иначе false
		/// </returns>
		public static bool acadnet_MLeader_Edit_Text_ByID(ObjectId id,string txt)
		{
			bool ret=false;
			try
			{
				Document doc = Application.DocumentManager.MdiActiveDocument;
				Database db = doc.Database;
				using (doc.LockDocument())
				{
					using (Transaction tx = db.TransactionManager.StartTransaction())
					{
						BlockTable bt =
							(BlockTable)tx.GetObject(db.BlockTableId, OpenMode.ForWrite);
						BlockTableRecord btr =
							(BlockTableRecord)tx.GetObject(bt[BlockTableRecord.ModelSpace],
							                               OpenMode.ForWrite);
						object obj = tx.GetObject(id, OpenMode.ForWrite,false,true);
						if (obj != null)
							if (obj is MLeader)
						{
							// A clone is edited and reassigned, because the leader's MText must be
							// set back as a whole for the change to take effect.
							object o = (obj as MLeader).MText.Clone();
							string txt1 = CreateTextforMText(txt,"0.6",false);
							// The new text is written only when the formatted contents differ. The
							// method returns true only in that case.
							if ((o as MText).Contents != txt1) {
								(o as MText).Contents = txt1;
								if (o != null) {
									(obj as MLeader).UpgradeOpen();
									(obj as MLeader).MText = o as MText;
									ret = true;
								}
							}
						}
						tx.Commit();
					}
				}
			}
			catch {}
			return ret;
		}
		/// <summary>
		/// функция перемещения объекта по переданному вектору
		/// </summary>
		/// <param name="id">
		/// ObjectId объекта
		/// </param>
		/// <param name="move">
		/// 2d-вектор перемещения
		/// </param>
		public static void Move(ObjectId id,Point3d move)
		{
			try
			{
				Document doc = Application.DocumentManager.MdiActiveDocument;
				Database db = doc.Database;
				using (doc.LockDocument())
				{
					using (Transaction tx = db.TransactionManager.StartTransaction())
					{
						BlockTable bt =
							(BlockTable)tx.GetObject(db.BlockTableId, OpenMode.ForWrite);
						BlockTableRecord btr =
							(BlockTableRecord)tx.GetObject(bt[BlockTableRecord.ModelSpace],
							                               OpenMode.ForWrite);
						object obj = tx.GetObject(id, OpenMode.ForWrite,false,true);
						if (obj != null)
						{
							Entity pl = (Entity)obj;
							Vector3d vec = new Vector3d(move.X,move.Y,0d);
							// Only X and Y of move are used, so the entity never shifts in Z.
							Matrix3d mat3d = Matrix3d.Displacement(vec); // Матрица трансформации, учитывающая смещение по координатным осям X,Y,Z
							pl.TransformBy(mat3d); // Трансформируется объект
						}
						tx.Commit();
					}
				}
			}
			catch {}
		}
		/// <summary>
		/// функция назначения слоя объекту
		/// </summary>
		/// <param name="id">
		/// ObjectId объекта
		/// </param>
		/// <param name="lName">
		/// имя устанавливаемого слоя
		/// </param>
		public static void SetLayer_ent(ObjectId id,string lName)
		{
			try
			{
				Document doc = Application.DocumentManager.MdiActiveDocument;
				Database db = doc.Database;
				using (doc.LockDocument())
				{
					using (Transaction tx = db.TransactionManager.StartTransaction())
					{
						BlockTable bt =
							(BlockTable)tx.GetObject(db.BlockTableId, OpenMode.ForWrite);
						BlockTableRecord btr =
							(BlockTableRecord)tx.GetObject(bt[BlockTableRecord.ModelSpace],
							                               OpenMode.ForWrite);
						object obj = tx.GetObject(id, OpenMode.ForWrite,false,true);
						if (obj != null)
						{
							(obj as Entity).Layer = lName;
						}
						tx.Commit();
					}
				}
			}
			catch {}
		}
		/// <summary>
		/// функция поиска ObjectId стиля мультистрелки по имени
		/// </summary>
		/// <param name="Name">
		/// имя искомого стиля
		/// </param>
		/// <param name="db">
		/// текущая БД
		/// </param>
		/// <param name="retID">
		/// ObjectID искомого стиля при успещном выполнении
		/// </param>
		/// <returns>
		/// true – если такой стиль найден (иначе false)
		/// </returns>
		public static bool getMlStByName(string Name, Database db, ref ObjectId retID)
		{
			bool f = false;
			using (Transaction tx = db.TransactionManager.StartTransaction())
			{
				DBDictionary mlST =
					(DBDictionary)tx
					.GetObject(db.MLeaderStyleDictionaryId, OpenMode.ForRead);
				try
				{
					// An unknown style name falls back to "Standard" and still returns true. The
					// result is false only when that lookup fails too.
					if (mlST.Contains(Name))
					{
						retID = mlST.GetAt(Name);
						f = true;
					}
					else
					{
						retID = mlST.GetAt("Standard");
						f = true;
					}
				}
				catch { f = false; }
				tx.Commit();
			}
			return f;
		}
		/// <summary>
		/// функция формирования мультистрелки
		/// </summary>
		/// <param name="s">
		/// текст мультстрелки
		/// </param>
		/// <param name="pnt1">
		/// точка начала мультистрелки
		/// </param>
		/// <param name="pnt2">
		/// точка начала текста мультистрелки
		/// </param>
		/// <param name="leader">
		/// ссылка на новый объект MultiLeader
		/// </param>
		public static void acadnet_add_MLeader(string s, Point3d pnt1, Point3d pnt2,ref MLeader leader,
		   Database db = null,string StName = "", MText mtxt = null)
	    {
		    leader = new MLeader();
		    MText mt = null;
			if (mtxt==null) {
				mt = new MText();
				mt.Location = pnt2;
				mt.Contents = s;
			}
			else {
				mt = mtxt;
			}
		    ObjectId lId = new ObjectId();
		    try
			{
				if (db!=null)
				if (StName!="")			    
					if (getMlStByName(StName, db, ref lId))
						leader.MLeaderStyle = lId;
			}
			catch {
			}
		   leader.MText = mt;
			
			// With text to the right of the arrow point, the leader goes on the left. With text to
			// the left, the leader goes on the right.
			if (pnt2.X>pnt1.X)
			{
				leader.SetTextAttachmentType(TextAttachmentType.AttachmentBottomLine, LeaderDirectionType.LeftLeader);
			}
			else
			{
				leader.SetTextAttachmentType(TextAttachmentType.AttachmentBottomLine, LeaderDirectionType.RightLeader);
			}
			try
			{
				// This overrides the attachment set just above. If the assignment throws, the
				// earlier setting stays.
				leader.TextAttachmentType=TextAttachmentType.AttachmentBottomOfTopLine;
			}
			catch
			{}
			leader.AddLeaderLine(new Point3d(pnt1.X,pnt1.Y,0));
	    }
		public static double get_num(string msg)
		{
			Document doc = Application.DocumentManager.MdiActiveDocument;
			if (doc == null) return 0;
			Editor ed = doc.Editor;
			PromptDistanceOptions pdo = new PromptDistanceOptions("\n" + msg + ": ");
			PromptDoubleResult pint = ed.GetDistance(pdo);
			try
			{
				return pint.Value;
			}
			catch {return 0;}
		}
		public static string get_str(string msg)
		{
			Document doc = Application.DocumentManager.MdiActiveDocument;
			if (doc == null) return "";
			Editor ed = doc.Editor;
			PromptStringOptions psk = new PromptStringOptions("\n" + msg + ": ");
			PromptResult pint = ed.GetString(psk);
			try
			{
				return pint.StringResult;
			}
			catch
			{
				return "";
			}
		}
		public static PromptStatus get_num_2023(string msg,ref double res)
		{
			Document doc = Application.DocumentManager.MdiActiveDocument;
			if (doc == null) return PromptStatus.Error;
			Editor ed = doc.Editor;
			PromptDistanceOptions pdo = new PromptDistanceOptions("\n" + msg + ": ");
			PromptDoubleResult pint = ed.GetDistance(pdo);
			try
			{
				res = pint.Value;
			}
			catch {}
			// Status is returned so callers can tell a cancel from a real value. res keeps its old
			// value when nothing was read.
			return pint.Status;
		}
		public static PromptStatus get_str_2023(string msg,ref string ret)
		{
			Document doc = Application.DocumentManager.MdiActiveDocument;
			if (doc == null) return PromptStatus.Error;
			Editor ed = doc.Editor;
			PromptStringOptions psk = new PromptStringOptions("\n" + msg + ": ");
			PromptResult pint = ed.GetString(psk);
			try
			{
				ret = pint.StringResult;
			}
			catch {}
			// ret keeps its old value when no string was read, and Status tells the caller why.
			return pint.Status;
		}
		public static Point3d get_ent_center(Entity ent)
		{
			Extents3d ext=ent.GeometricExtents;
			return new Point3d(ext.MinPoint.X+(ext.MaxPoint.X-ext.MinPoint.X)/2,
			                   ext.MinPoint.Y+(ext.MaxPoint.Y-ext.MinPoint.Y)/2,
			                   0);
		}
		public static void Add_Text(piket p,string s,double h=0,string L="0",
		                      int col=7,
		                      TextHorizontalMode HM=TextHorizontalMode.TextLeft,
		                      double Ang=0,Point3d BasePnt=new Point3d())
		{
			if (s.Trim()=="")return;
			if (p==null) return;
			// A zero or negative height falls back to 2.5. Blank text and a null point draw
			// nothing.
			if (h<=0) h=2.5;
			DBText d = new DBText();
			d.TextString = s;
			d.Height = h;
			d.Layer = L;
			d.ColorIndex = col;
			d.HorizontalMode = HM;
			d.VerticalMode = TextVerticalMode.TextBottom;
			Point3d pnt = new Point3d(p.x, p.y, 0);
			// Left-aligned text is rotated before it is placed. Other alignments are rotated after
			// their alignment point is set, both about BasePnt.
			if (HM==TextHorizontalMode.TextLeft)
			{
				if (Ang!=0)
					d.TransformBy(Matrix3d.Rotation(Ang,Vector3d.ZAxis,BasePnt));
			}
			d.AlignmentPoint = pnt;
			d.Position = pnt;
			if (HM!=TextHorizontalMode.TextLeft)
			{
				if (Ang!=0)
					d.TransformBy(Matrix3d.Rotation(Ang,Vector3d.ZAxis,BasePnt));
			}
			add_Ent(d);
		}
		/// <summary>
		/// функция добавления одного элемента в текущий файл документа
		/// </summary>
		/// <param name="ent">
		/// ссылка на объект
		/// </param>
		/// <returns>
		/// id объекта
		/// </returns>
		public static ObjectId add_Ent(Entity ent)
		{
			// A default ObjectId is returned when ent is null or adding fails, so callers must
			// check the result before using it.
			ObjectId id = new ObjectId();
			try
			{
				Document doc = Application.DocumentManager.MdiActiveDocument;
				Database db = doc.Database;
				using (doc.LockDocument())
				{
					using (Transaction tx = db.TransactionManager.StartTransaction())
					{
						BlockTable bt =
							(BlockTable)tx.GetObject(db.BlockTableId, OpenMode.ForWrite);
						BlockTableRecord btr =
							(BlockTableRecord)tx.GetObject(bt[BlockTableRecord.ModelSpace],
							                               OpenMode.ForWrite);
						if (ent != null) {
							id=btr.AppendEntity(ent);
							tx.AddNewlyCreatedDBObject(ent, true);
						}
						tx.Commit();
					}
				}
			}
			catch {}
			return id;
		}
		/// <summary>
		/// функция добавления элементов в текущий файл документа
		/// </summary>
		/// <param name="ents">
		/// список сущностей для добавления
		/// </param>
		public static void add_Ents(List<Entity> ents,bool WithMsg=false)
		{
			try
			{
				Document doc = Application.DocumentManager.MdiActiveDocument;
				Database db = doc.Database;
				using (doc.LockDocument())
				{
					using (Transaction tx = db.TransactionManager.StartTransaction())
					{
						BlockTable bt =
							(BlockTable)tx.GetObject(db.BlockTableId, OpenMode.ForWrite);
						BlockTableRecord btr =
							(BlockTableRecord)tx.GetObject(bt[BlockTableRecord.ModelSpace],
							                               OpenMode.ForWrite);
						foreach (Entity ent in ents)
						{
							if (ent != null) {
								ObjectId id =
									btr.AppendEntity(ent);
								tx.AddNewlyCreatedDBObject(ent, true);
							}
						}
						tx.Commit();
					}
				}
			}
			catch(System.Exception e)
			{
				if (WithMsg)
				{
					MessageBox.Show("Ошибка добавления элементов\n" + e.Message);
				}
			}
		}
		public static Extents3d add_Ents_EXT(List<Entity> ents,List<ObjectId> ids)
		{
			Extents3d retVal = new Extents3d();
			bool hasExt = false;
			try
			{
				Document doc = Application.DocumentManager.MdiActiveDocument;
				Database db = doc.Database;
				using (doc.LockDocument())
				{
					using (Transaction tx = db.TransactionManager.StartTransaction())
					{
						BlockTable bt =
							(BlockTable)tx.GetObject(db.BlockTableId, OpenMode.ForWrite);
						BlockTableRecord btr =
							(BlockTableRecord)tx.GetObject(bt[BlockTableRecord.ModelSpace],
							                               OpenMode.ForWrite);
						foreach (Entity ent in ents)
						{
							if (ent != null) {
								ObjectId id =
									btr.AppendEntity(ent);
								ids.Add(id);
								tx.AddNewlyCreatedDBObject(ent, true);
								// Aligned dimensions are not merged into the returned extents.
								// With no other entities, the default Extents3d is returned.
								if (!(ent is AlignedDimension))
								{
									if (hasExt) retVal.AddExtents(ent.GeometricExtents);
									else retVal = ent.GeometricExtents;
									hasExt = true;
								}
							}
						}
						tx.Commit();
					}
				}
			}
			catch{}
			return retVal;
		}		
		/// <summary>
		/// функция добавления элементов в базу данных чертежа
		/// </summary>
		/// <param name="ents">
		/// коллекция entities 
		/// </param>
		/// <param name="db">
		/// объект базы данных чертежа
		/// </param>
		public static void add_Ents_db(List<Entity> ents, ref Database db)
		{
			using (Transaction tx = db.TransactionManager.StartTransaction())
			{
				BlockTable bt =
					(BlockTable)tx.GetObject(db.BlockTableId, OpenMode.ForWrite);
				BlockTableRecord btr =
					(BlockTableRecord)tx.GetObject(bt[BlockTableRecord.ModelSpace],
					                               OpenMode.ForWrite);
				List<Line> lns = new List<Line>();
				foreach (Entity ent in ents)
				{
					if (ent != null)
					{
						// Entities are appended to the model space of the given database, which
						// can be a side database, and no document lock is taken.
						ObjectId id = btr.AppendEntity(ent);
						tx.AddNewlyCreatedDBObject(ent, true);
					}
				}
				tx.Commit();
			}			
		}
		public static bool get_pnt(string msg,ref Point3d pnt)
		{
			Document doc = Application.DocumentManager.MdiActiveDocument;
			if (doc == null) return false;
			PromptPointOptions ppo = new PromptPointOptions("\n" + msg);
			PromptPointResult res = doc.Editor.GetPoint(ppo);
			if (res.Status==PromptStatus.OK) {
				pnt = res.Value;
				return true;
			}
			return false;
		}
		/// <summary>
		/// функция возвращает entity, указанный пользователем в текущем документе
		/// </summary>
		/// <param name="msg">
		/// текст сообщения текущему пользователю
		/// </param>
		/// <param name="ret">
		/// успешность выполнения операции
		/// </param>
		/// <param name="ent">
		/// возвращаемая сущность
		/// </param>
		public static void get_ent(string msg,out bool ret,out Entity ent)
		{
			ret=false;
			ent = null;
			Database db = Application.DocumentManager.MdiActiveDocument.Database;
			using (Transaction tx = db.TransactionManager.StartTransaction())
			{
				try
				{
					PromptEntityOptions peo = new PromptEntityOptions("\n" + msg);
					PromptEntityResult resb = Application.DocumentManager.MdiActiveDocument.Editor.GetEntity(peo);
					Entity ent2 = tx.GetObject(resb.ObjectId, OpenMode.ForRead) as Entity;
					ent = ent2;
					// With cloning on, the caller gets an unsaved copy. Without it, the caller
					// gets the object read in the transaction that has now ended. A cancelled pick
					// throws inside the try and leaves ret false.
					if (psm_Vars.AsCloneAcadEntity)
						ent = ent2.Clone() as Entity;
					ret=true;
				}
				catch{}
				tx.Commit();					
			}
		}
		/// <summary>
		/// функция возвращает полилинию, выбранну пользователем
		/// </summary>
		/// <param name="msg">
		/// текст сообщения пользователю
		/// </param>
		/// <returns>
		/// Полилиния или null
		/// </returns>
		public static Polyline get_pl(string msg)
		{
			Entity ent=null;
			bool r = false;
			get_ent(msg,out r,out ent);
			if (!r) return null;
			if (!(ent is Polyline)) return null;
			return ent as Polyline;
		}
	}
}
