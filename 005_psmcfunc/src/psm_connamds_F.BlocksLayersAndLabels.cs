/*
 * AutoCAD helpers for route drawings: geometry checks that mark intersections with small red
 * circles or snap line ends onto a circle centre, copying of block, layer and text-style tables
 * between databases, leaders and text labels for pits along a route axis, and commands that read
 * elevations from picked texts and rewrite a text with a computed difference. Each database helper
 * opens its own transaction and commits it before returning. Fill_ListLayer and acadnet_getList_TT
 * gather layer names or cloned text styles that Add_ListLayer and Add_ListTT can then create in
 * another database. The text commands repeat until a pick is cancelled or a picked text cannot be
 * read as a number.
 */
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Runtime;
using obmevel.psm_knl;
using System.Windows.Forms;
using obmevel;
using psm_cfunc;
using psm_knl = obmevel.psm_knl;

namespace psm_cfunc {
public partial class psm_connamds_F
{
	
	/// <summary>
	/// Marks every intersection point with a red circle (colour index 1, radius 0.5) appended to
	/// ents; the circles are not added to any database here. Returns true when at least one point
	/// was found.
	/// </summary>
	public bool Intersect(Entity e1,Entity e2,List<Entity> ents)
	{
		 Point3dCollection col = new Point3dCollection();	 
		 // ExtendThis treats e1 as extended past its ends, so points on e2 beyond e1's actual ends
		 // are also counted.
		 e1.IntersectWith(e2, Autodesk.AutoCAD.DatabaseServices.Intersect.ExtendThis, col, System.IntPtr.Zero, System.IntPtr.Zero);
		   if (col.Count > 0)
            {
                foreach (Point3d point in col)
                {
                    Circle lin = new Circle();
                    lin.Center = point;
                    lin.Radius = 0.5;
                    lin.ColorIndex = 1;
                    ents.Add(lin);
                }
            }
		return col.Count>0;
    }
 

	[CommandMethod("PSM_CELL_SHOW")]
	public void acad_comm_cell_show() {
       try
    {
        // The command ends silently when SvTrasses is missing or empty; any exception while
        // opening the form is swallowed.
        if (psm_knl.psm_Global.psm_Vars.SvTrasses == null) return;
        if (((psm_knl.psm_Kernel.Trasses)psm_knl.psm_Global.psm_Vars.SvTrasses).Count == 0) return;
        Frm_Remote_IDs controller_scr = new Frm_Remote_IDs();
        controller_scr.Show();
    }
    catch 
    {
    }
   
        
    }
	
	
	/// <summary>
	/// Collects every TEXT entity, reports the count, clears dels and adds each text's grid cell to
	/// sqrs. The position is divided by 10 and truncated toward zero, e.g. (123.7, -45.2) gives
	/// cell (12, -4).
	/// </summary>
	public void acad_comm_text_dbl_delete()
	{
		List<Entity> list = new List<Entity>();
	
		milevo.acad_Func.get_Ents_criteria_type("TEXT",ref list);
        System.Windows.Forms.MessageBox.Show("Найдено текстов: " + list.Count.ToString() + " шт.");
	

	
		dels.Clear();
		// Nothing to process when no text was found.
		if (list.Count == 0) return;
		Point2d center=new Point2d(((DBText)list[0]).Position.X,((DBText)list[0]).Position.Y);
		foreach (Entity e in list)
		{
			
		
		
			var t = e as DBText;
			var center1=new Point2d((int)(t.Position.X/10),(int)(t.Position.Y/10));
			sqrs.Add(center1);
						
		}
		
	}
	
	
   
    /// <summary>
    /// Выбор линии, блока, группы по характеристикам объекта для получения списка однотипных объектов
    /// </summary>
    public List<Entity> get_user_ents(string msg)
    {
        Entity e = null;
        bool stop = false;
        milevo.acad_Func.get_ent(msg, out stop, out e);
        // The pick helper's stop flag is true after a successful pick; otherwise no list is built
        // and null is returned.
        if (!stop) return null;
        List<Entity> list = new List<Entity>();
        string layer = e.Layer;

        // Selects entities of the same DXF class name on the same layer as the picked one.
        milevo.acad_Func.get_Ents_criteria_type_layer(e.GetRXClass().DxfName, layer, ref list);

        return list;
    }
	
	

	/// <summary>
	/// Tries four endpoint pairings in fixed order (start/start, start/end, end/start, end/end).
	/// The first pair where one end of each line lies inside the circle enlarged by 2% has both
	/// ends moved to the circle centre; the flag passed to SetPoint_Line_ByID is true for a start
	/// point and false for an end point. Returns false and changes nothing when no pair matches.
	/// </summary>
	public bool IsShod(Line L1,Line L2,Circle cir)
	{
		
		Point3d p1 =L1.StartPoint;
		Point3d p2 =L1.EndPoint;
		Point3d p3 =L2.StartPoint;
		Point3d p4 =L2.EndPoint;
		// The snap target keeps the circle's X and Y but is flattened to Z = 0.
		Point3d p0 = new Point3d(cir.Center.X,cir.Center.Y,0);
		
		int procentOffset=2;
		if (PntInRound(p1,cir,procentOffset)&& PntInRound(p3,cir,procentOffset))
		{
			milevo.acad_Func.SetPoint_Line_ByID(L1.ObjectId,p0,true);
			milevo.acad_Func.SetPoint_Line_ByID(L2.ObjectId,p0,true);

			return true;
		}
		else if  (PntInRound(p1,cir,procentOffset)&& PntInRound(p4,cir,procentOffset))
		{
			milevo.acad_Func.SetPoint_Line_ByID(L1.ObjectId,p0,true);
			milevo.acad_Func.SetPoint_Line_ByID(L2.ObjectId,p0,false);
			return true;
		}
		else    if  (PntInRound(p2,cir,procentOffset)&& PntInRound(p3,cir,procentOffset))
		{
			milevo.acad_Func.SetPoint_Line_ByID(L1.ObjectId,p0,false);
			milevo.acad_Func.SetPoint_Line_ByID(L2.ObjectId,p0,true);
			return true;
		}
		else   	if  (PntInRound(p2,cir,procentOffset)&& PntInRound(p4,cir,procentOffset))
		{
			
			milevo.acad_Func.SetPoint_Line_ByID(L1.ObjectId,p0,false);
			milevo.acad_Func.SetPoint_Line_ByID(L2.ObjectId,p0,false);
			return true;
		}	
		else return false;		
		
		
		
	}
	public bool PntInRound(Point3d pnt2d,Circle cir,int procentPlus)
	{
		// Radius grows by procentPlus percent: radius 10 with 2 gives 10.2, and a point must be
		// strictly closer than that.
		double r1=cir.Radius + cir.Radius * procentPlus / 100d;
		return cir.Center.DistanceTo(pnt2d)<r1;
	}
	
	/// <summary>
	/// Fills r and pnt only for circles, ellipses (major radius) and arcs; for any other entity
	/// both refs keep their incoming values.
	/// </summary>
	public void getDataLine2(Entity ent,ref double r, ref Point3d pnt)
	{
        if (ent is Autodesk.AutoCAD.DatabaseServices.Circle)
        {
            r = (ent as Autodesk.AutoCAD.DatabaseServices.Circle).Radius;
            pnt = (ent as Autodesk.AutoCAD.DatabaseServices.Circle).Center;
        }
        if (ent is Autodesk.AutoCAD.DatabaseServices.Ellipse)
        {
            r = (ent as Autodesk.AutoCAD.DatabaseServices.Ellipse).MajorRadius;
            pnt = (ent as Autodesk.AutoCAD.DatabaseServices.Ellipse).Center;
        }
        if (ent is Autodesk.AutoCAD.DatabaseServices.Arc)
        {
            r = (ent as Autodesk.AutoCAD.DatabaseServices.Arc).Radius;
            pnt = (ent as Autodesk.AutoCAD.DatabaseServices.Arc).Center;
        }
		
	}
	public bool acadnet_block_getbyName(String bName, Database db, ref ObjectId id,string Att)
	{
		bool inBTT=false;
		using (Transaction tr = db.TransactionManager.StartTransaction())
		{
			 BlockTable bt = (BlockTable)tr.GetObject( db.BlockTableId, OpenMode.ForRead);
             // The name looked up is Att prefixed to bName; id is written only when that name
             // exists.
             string fullname= Att+bName;
			if (bt.Has(fullname))
			{
				inBTT=true;
				id =bt[fullname];
			}
			tr.Commit();
		}
			
		return inBTT;
	}
	
    
    public void acadnet_block_clear(Database db)
    {
        using (Transaction tr=db.TransactionManager.StartTransaction())
        {
            BlockTable bt=(BlockTable)tr.GetObject(db.BlockTableId,OpenMode.ForWrite);
            foreach (ObjectId btrId in bt)
            {
                BlockTableRecord btr = (BlockTableRecord)tr.GetObject(btrId, OpenMode.ForWrite);
                // Erases each block definition that is not a layout and has no references.
                if (btr.GetBlockReferenceIds(false, false).Count == 0 && !btr.IsLayout )
                {
                    btr.Erase();                   
                }
            }
          
            tr.Commit();
        }
    }
	/// <summary>
	/// Adds the name of every layer; the HashSet drops duplicates, so the same set can collect
	/// names from several databases.
	/// </summary>
	public void Fill_ListLayer(Database db, ref HashSet<string> NewNames)
	{
       
		using (Transaction tr=db.TransactionManager.StartTransaction())
		{
			
			LayerTable lt=(LayerTable)tr.GetObject(db.LayerTableId,OpenMode.ForWrite);
	
			
			foreach (ObjectId lay in lt)
			{
				LayerTableRecord ltr = tr.GetObject(lay, OpenMode.ForWrite) as LayerTableRecord;
				NewNames.Add(ltr.Name);
			}
			
			tr.Commit();
		}
		
	}
	public void Add_ListLayer(Database db,HashSet<string>NewNames)
	{
		using (Transaction tr=db.TransactionManager.StartTransaction())
		{
			LayerTable lt=(LayerTable)tr.GetObject(db.LayerTableId,OpenMode.ForWrite);
			foreach (string name in NewNames)
			{
				// Only names are carried over, so each created layer gets default properties. The
				// table is already opened for write, so the upgrade branch is not taken.
				if (!lt.Has(name))
				{
					LayerTableRecord newL = new LayerTableRecord();
					newL.Name = name;
						if (!lt.IsWriteEnabled)
          					lt.UpgradeOpen();
					
         				lt.Add(newL);  
					tr.AddNewlyCreatedDBObject(newL, true);
				}
			}
		
			tr.Commit();
		}
		
	}
    public void acadnet_getList_TT(Database db,ref List<TextStyleTableRecord>tss)
    {
       
				using (Transaction tr = db.TransactionManager.StartTransaction())
				{
					TextStyleTable textStyleTablePr = (TextStyleTable)tr.GetObject(db.TextStyleTableId, OpenMode.ForRead, false);
					foreach (ObjectId textStyleId in textStyleTablePr)
				{
                    TextStyleTableRecord tsr = tr.GetObject(textStyleId, OpenMode.ForRead) as TextStyleTableRecord;
                    // A style already in tss (by name) is not added again.
                    if (!tss.Exists(t => t.Name == tsr.Name))
                    {
                        MessageBox.Show("tsr.Name = " + tsr.Name);

                            tss.Add(tsr.Clone() as TextStyleTableRecord);
                    }
				}
				tr.Commit();
		}
        string tsstr = "";
        foreach (TextStyleTableRecord tsr1 in tss) tsstr = tsstr + tsr1.Name + "\n";
        MessageBox.Show("текстовые стили"+tsstr);
    }
public void Add_ListTT(Database db,HashSet<TextStyleTableRecord>tss)
	{
				using (Transaction tr=db.TransactionManager.StartTransaction())
				{
					TextStyleTable textStyleTablePr=(TextStyleTable)tr.GetObject(db.TextStyleTableId,OpenMode.ForWrite);
					foreach (TextStyleTableRecord tt in tss)
					{
                        // Blank names and names already in the target table are skipped; every
                        // other record is added to this database as a new object.
                        if (tt.Name.Trim() != "")
                        {
                            if (!textStyleTablePr.Has(tt.Name))
                            {

                                if (!textStyleTablePr.IsWriteEnabled)
                                    textStyleTablePr.UpgradeOpen();

                                textStyleTablePr.Add(tt);
                                tr.AddNewlyCreatedDBObject(tt, true);
                            }
                        }
					}
				
					tr.Commit();
				}
		
	}
	
	/// <summary>
	/// Appends, without clearing ids first, the id of every block definition that is neither
	/// anonymous nor a layout, Xrefs included.
	/// </summary>
	public  void GET_BLOCK_IDS(ref ObjectIdCollection ids, Database Sourcedb)
    {
           using (Transaction tr = Sourcedb.TransactionManager.StartTransaction())
            {
            BlockTable bt = (BlockTable)tr.GetObject(Sourcedb.BlockTableId,
                                         OpenMode.ForRead, false);
            foreach (ObjectId id in bt)
            {
                // Add all the non-anonymous blocks, even Xrefs

                BlockTableRecord btr = (BlockTableRecord)
             tr.GetObject(id, OpenMode.ForRead, false);
                if (!btr.IsAnonymous)
                {
                    if (!btr.IsLayout)
                        ids.Add(id);
                }
                btr.Dispose();
            }
            tr.Commit();
        }
    }
	


	/// <summary>
	/// Only for a surface object that reports itself as a pit: finds its axis entity by handle and
	/// draws a multileader from the axis centre to a point offset by (+30, +20). The depth Hpodval
	/// is printed with a dot decimal, e.g. 1,5 gives "2.0х1.5x2.0(ДxГхШ)".
	/// </summary>
	public static void DraML_kotlovan(psm_knl.psm_Kernel.ObjPoverh pov, Document doc, string suff, string StName)
    {
        if (pov != null)
        {
            if (pov.IsCotlovan())
            {
                Entity ent = null;
                milevo.acad_Func.get_obj_ByHandle(pov.AXE.ID, doc, ref ent);
                if (ent != null)
                {
                    Point3d ptCenter = milevo.acad_Func.get_ent_center(ent);
                    Point3d ptBase = new Point3d(ptCenter.X + 30, ptCenter.Y + 20, 0);
                    MLeader ml = null;

                    string Txt = suff + "\nкотлован\n" + "2.0х" + pov.Hpodval.ToString().Replace(",", ".") + "x2.0(ДxГхШ)";

                    milevo.acad_Func.acadnet_add_MLeader(Txt, ptCenter, ptBase, ref ml, doc.Database, StName, null);
                    if (ml != null) milevo.acad_Func.add_Ent(ml);

                }


            }

        }

    }
		
	public static void KOLTLOVAN_INFO_TOPLAN(psm_knl.psm_Kernel.Trassa t)
	{
        if (Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument == null) return;
		 Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
		    if (doc == null) return;
		if (t!=null)
		{
			psm_knl.psm_Kernel.ObjPoverh po1=null;
			psm_knl.psm_Kernel.ObjPoverh po2=null;
			// GetMaxAndMinKotlovan fills po2 first and po1 second; po1 is labelled "Рабочий" and
			// po2 "Приемный" below.
			if (t.GetMaxAndMinKotlovan(ref po2, ref po1))
			{
				
					
					
					Entity axe_ent = null;	
					milevo.acad_Func.get_obj_ByHandle(t.AXE.ID, doc, ref axe_ent);
					if (axe_ent !=null)
					{
					Point3d ptCenter = milevo.acad_Func.get_ent_center(axe_ent);	
					Point3d ptBase = new Point3d(ptCenter.X + 30,ptCenter.Y + 20, 0);		
					MLeader axe_ml	= null;	
					Polyline axe_pl=axe_ent as Polyline;
					double stx=po2.ProfPos.x;
					double endx=po2.ProfPos.GetBase().x;
					double mst=((psm_knl.psm_Kernel.psm_point2d)t.ms).x;
					// Midpoint of po2's profile span divided by the profile scale, less DXgnb1.
					// E.g. stx 100, endx 140, mst 2, DXgnb1 5: (100 + 20) / 2 = 60, so the label
					// reads "Методом ГНБ - 55 м".
					double length_gnb= (stx + ((endx-stx)/2))/mst;
											
					double ldivb=length_gnb-t.DXgnb1;
					string txt_ml="Методом ГНБ - " +  Math.Round(ldivb,1).ToString().Replace(",",".") + " м" ;
					
					
					// Besides the leader, a plain text with the solution name and the same length
					// is placed at the axis centre.
					DBText txt_ins=new DBText();
					txt_ins.Position=ptCenter;
					txt_ins.TextString=  t.SolutionName + "\t" + Math.Round(ldivb,1).ToString().Replace(",",".") + " м" ;
					  
					milevo.acad_Func.add_Ent(txt_ins);
					
					
					//text style
					
					string ST="psm_500";
					
					milevo.acad_Func.acadnet_add_MLeader(txt_ml, ptCenter, ptBase, ref axe_ml, doc.Database,ST, null);
					if (axe_ml != null) milevo.acad_Func.add_Ent(axe_ml);
					
					DraML_kotlovan(po1,doc,"Рабочий",ST);
					
					DraML_kotlovan(po2,doc,"Приемный",ST);
					}
					
			}
		}
	}
	public  psm_knl.psm_Kernel.piket GetConnect(psm_data_panshet.Net_Node n, Point3d pos)
    {

        bool stop = false;
        Entity ent;
        // The picked text must hold a 1-based connection number. A non-text pick leaves num at 0,
        // and the resulting index error is caught and returns null.
        milevo.acad_Func.get_ent("Укажите номер подключения", out stop, out ent);
        if (!stop) return null;

        int num = 0;
        if (ent is DBText)
        {
            if (!int.TryParse((ent as DBText).TextString.Trim(), out num))
                return null;
        }
        try
        {
            // Builds a piket at pos from the chosen connection's height h1.H and section x,
            // returned only if the user confirms with OK.
            psm_knl.psm_Kernel.piket p1 = new psm_knl.psm_Kernel.piket(pos.X, pos.Y,
                    new psm_knl.psm_Kernel.descrH(n.connts[num - 1].h1.H, ""),
                    new psm_knl.psm_Kernel.descrH(n.connts[num - 1].sec.x, ""), null, null, "", false);
            string txt = "Принять отметку подключения " + num.ToString() + "?\n" + n.connts[num - 1].h1.H.ToString();
            if (MessageBox.Show(txt, "ПС Профиль", MessageBoxButtons.OKCancel) == System.Windows.Forms.DialogResult.OK) return p1;
            return null;
        }
        catch
        {
            return null;
        }
    }

    public  bool CONTROL_TRASSA(bool ShowErrMsg)
    {
        try
        {
            // True only when PrTrasses is present and holds at least one route; the error message
            // appears only when ShowErrMsg is set.
            bool err_pt = psm_knl.psm_Global.psm_Vars.PrTrasses != null;
            if (err_pt) err_pt = (psm_knl.psm_Global.psm_Vars.PrTrasses as psm_knl.psm_Kernel.Trasses).Count > 0;
            if (ShowErrMsg && !err_pt) System.Windows.Forms.MessageBox.Show("Ошибка 8: Проектируемые трассы не загружены в ПС Профиль");
            return err_pt;
        }
        catch
        {
            return false;
        }

    }

    public  int GetNumRight(string txt)
    {
        string ret = "";
        // Reads trailing digits from right to left. Returns -1 when the string has no trailing
        // digits.
        for (int i = txt.Length - 1; i >= 0; i--)
        {
            int d = 0;
            if (int.TryParse(txt[i].ToString(), out d))
                ret = d.ToString() + ret;
            else return ret == "" ? -1 : Convert.ToInt32(ret);
        }
        return ret == "" ? -1 : Convert.ToInt32(ret);
    }

    /// <summary>
    /// Returns everything before the trailing digits, so "ПК12" gives "ПК". An all-digit or empty
    /// string gives "".
    /// </summary>
    public  string GetSubStrBeforeNumRight(string txt)
    {
        int d = 0;
        for (int i = txt.Length - 1; i >= 0; i--)
            if (!int.TryParse(txt[i].ToString(), out d)) return txt.Substring(0, i + 1);
        return "";
    }





	[CommandMethod("PSM_TXT_DIF")]
	public  void PSM_RAZ_TXT()
	{
		while (true)
		{
			double toz=0,tsk=0,tgl=0;

			Entity ent=null;
			// The three picks leave ent holding the depth text, which is the one rewritten.
			if (!getText("Укажите отметку земли", ref toz,out ent)) return;
			if (!getText("Укажите отметку сети", ref tsk,out ent)) return;
			if (!getText("Укажите текст глубины", ref tgl,out ent)) return;
			if (!(ent is DBText)) return;
			// Ground minus network, rounded to 2 places. E.g. 152.40 − 150.85 = 1.55; a depth text
			// of 1.50 is replaced with "1,55", while a matching depth text is only recoloured to
			// index 3.
			double dif=Math.Round(toz - tsk,2);

			if (dif != tgl)
				SetText( ent as DBText, (Math.Round(toz - tsk,2)).ToString().Replace(".", ","), -2);
			else
				SetText( ent as DBText, "", 3);
			

		}

	}

	[CommandMethod("PSM_TXT_OTM")]
	public  void PSM_TXT_OTM()
	{
		while (true)
		{
			double toz = 0, tsk = 0, tgl = 0;

			Entity ent = null;
			Entity ent2 = null;
			// Here ent holds the network elevation text; ent2 is reused for the other two picks.
			if (!getText("Укажите текст глубины", ref tgl,out ent2)) return;
			if (!getText("Укажите отметку сети", ref tsk,out ent)) return;
			if (!getText("Укажите отметку земли",ref toz,out ent2)) return;
			if (!(ent is DBText)) return;
			double dif=Math.Round(toz - tsk,2);

			// When ground minus network differs from the depth, the network text becomes ground
			// minus depth with two decimals. E.g. 152.40 − 1.50 gives "150,90".
			if (dif != tgl)
				SetText(ent as DBText, (String.Format("{0:##0.00}", Math.Round(toz - tgl, 2))).ToString().Replace(".", ","), -2);
			else
				SetText(ent as DBText, "", 3);


		}

	}	
	/// <summary>
	/// Replaces the text with a modified clone, so the result has a new ObjectId. An empty s keeps
	/// the old string and color −2 keeps the old colour. Failures are swallowed.
	/// </summary>
	public  void SetText(DBText txt, string s, int color = -2)
    {
        try
        {
            DBText txt1 = (DBText)txt.Clone();
            if (txt1 != null)
            {
                if (s != "") txt1.TextString = s;
                if (color != -2) txt1.ColorIndex = color;
                milevo.acad_Func.add_Ent(txt1);
                milevo.acad_Func.delete_EntById(txt.ObjectId);
            }
        }
        catch { }
	}
	
	public  bool getText(string msg,ref double v,out Entity ent)
	{
		bool stop = false;
		
		milevo.acad_Func.get_ent(msg, out stop, out ent);
		if (!stop) return false;
	

        // Commas are swapped for the current culture's separator so that double.TryParse, which
        // uses that culture, reads "152,40" in either convention.
        string ssp = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;

        if (!(ent is DBText)) return false;
            string sst = (ent as DBText).TextString.ToUpper();
            
        string stmp = "_";
        // Without "ЛОТ." the number is the part before the first "(", e.g. "152,40(ОЗ)" gives
        // "152,40"; with it, the number is the part after the last dot. The method returns false
        // on cancel, on a non-text pick or on a failed parse.
        if (sst.IndexOf("ЛОТ.") ==-1)
            stmp = sst.Split('(')[0].Replace(",", ssp);
        else
        {
            try
            {
                string[] sstp = sst.Split('.');
                stmp = sstp[sstp.Length - 1].Trim().Replace(",", ssp);
            }
            catch
            {
                return false;
            }
        }
        return double.TryParse(stmp.Trim(), out v);
	}
}
}
