/*
 * AutoCAD commands for site area and heat-load annotation, entity scaling and extension, point
 * ordering along polylines, vertex export, cadastral labels from layer names and numbered well
 * leaders. The two area commands share point_InPolygone, which turns a polyline into a piket chain
 * through acadnet_primitive_LoadCoordPolyLine2D and tests a center point against it. Entity
 * picking, selection and adding results to the drawing all go through milevo.acad_Func helpers.
 * GetStepNumCol fills the shared static psm_Vars.psmSettings on first use, and later calls reuse
 * it.
 */
namespace psm_cfunc
{ 
	using System;
	using System.Collections.Generic;
	using System.Windows;
	using System.Windows.Controls;
	using System.Windows.Forms;
	using System.ComponentModel;
	using System.Runtime.InteropServices;


	using Autodesk.AutoCAD.ApplicationServices;
	using Autodesk.AutoCAD.Internal;
	using Autodesk.AutoCAD.DatabaseServices;
	using Autodesk.AutoCAD.EditorInput;
	using Autodesk.AutoCAD.Runtime;
	using Autodesk.AutoCAD.Geometry;

	using obmevel;
	using obmevel.psm_knl;
	using obmevel.psm_knl.psm_Global;
	using obmevel.psm_knl.psm_Kernel;


	using milevo;
	using Point3d = Autodesk.AutoCAD.Geometry.Point3d;
//-----------------------------------------------------------------------------------------
public partial class psm_connamds_F{
	/// <summary>
	/// For each site contour, sections are the polylines whose center lies inside it, and storey
	/// texts count for a section when their center lies inside that section; each match adds
	/// section area times storey count to the site total.
	/// </summary>
	[CommandMethod("PSM_GET_AREA_1")]
		public void acad_comm_get_area_01(){
			Entity pl01;bool fl01=false;
			milevo.acad_Func.get_ent("Укажите контур площадки теплоснабжения",out fl01,out pl01);if(fl01==false)return;
			List<Entity> ents_pl=new List<Entity>();
			string layer01=pl01.Layer.ToString();
			// Site contours are every entity returned for the picked contour's layer name, not
			// just the picked one.
			milevo.acad_Func.get_Ents_criteria(layer01, ref ents_pl, true);


			Entity txt01;bool fl02=false;
			milevo.acad_Func.get_ent("Укажите текст с этажностями",out fl02,out txt01);if(fl02==false)return;
			List<Entity> ents_text=new List<Entity>();
			string layer02=txt01.Layer.ToString();
			milevo.acad_Func.get_Ents_criteria(layer02, ref ents_text, false);
			// An empty text set ends the command before any section is requested.
			if(ents_text.Count==0){
				System.Windows.Forms.MessageBox.Show("Нет набора однострочных текстов.\nВозможно был указан многострочный текст этажа");return;
			}
			List<Entity> ents_sec=new List<Entity>();Entity sec01;bool fl03=false;
// The section block pick is optional; section polylines are gathered from the picked polyline's
// layer only when that second pick succeeds.
milevo.acad_Func.get_ent("Укажите блок секции здания (необязательно)",out fl03,out sec01);Entity pl_sec; bool fl_pln = false;
			milevo.acad_Func.get_ent("Укажите полилинию секции здания", out fl_pln, out pl_sec); if (fl_pln) milevo.acad_Func.get_Ents_criteria(pl_sec.Layer, ref ents_sec, true);



			// When any block was picked, every INSERT in the drawing is exploded, not only the
			// picked one, and the resulting polylines are appended as sections without being added
			// to the database.
			if(fl03){
			List<Entity> ents_secB=new List<Entity>();
			milevo.acad_Func.get_Ents_criteria_type("INSERT", ref ents_secB);
			foreach(Entity e_blk in ents_secB){
			BlockReference b_ref=e_blk as BlockReference;
			DBObjectCollection explcoll=new DBObjectCollection();
			b_ref.Explode(explcoll);
			foreach(DBObject dbObj in explcoll){
				if(dbObj is Polyline)ents_sec.Add(dbObj as Polyline);
			}
			}
			}

System.Windows.Forms.MessageBox.Show("Секций = "+ents_sec.Count.ToString()+"\nПлощадок = "+ents_pl.Count.ToString()+"\nЭтажей = "+ents_text.Count.ToString());
			int cntPl=1;
			foreach(Entity ent_plsh in ents_pl){
				Point3d p_plsh=milevo.acad_Func.get_ent_center(ent_plsh);
				double S_plsh=0;
				foreach(Entity ent_sec in ents_sec){
					double S=0;int v_etag=0;
					Point3d p_sec=milevo.acad_Func.get_ent_center(ent_sec);
					// point_InPolygone returns 0 for inside and -1 otherwise, so only inside
					// sections are examined.
					if(point_InPolygone(p_sec,ent_plsh as Polyline)==0){
						foreach(Entity ent_t in ents_text){
							Point3d p_t=milevo.acad_Func.get_ent_center(ent_t);
							if(point_InPolygone(p_t,ent_sec as Polyline)==0){
								// A storey text that does not parse as an integer throws here,
								// which ends the command.
								v_etag=int.Parse((ent_t as DBText).TextString.Trim());
								S=v_etag*(ent_sec as Polyline).Area;
								S_plsh+=S;
								
								DBText txt01_add=new DBText();
								txt01_add.Height=3.5;
								string ss="S["+v_etag.ToString()+"] = ";
								txt01_add.ColorIndex=5;
								// The format pads to three digits, so a 12 m² section with 3
								// storeys labels "S[3] = 036", and 84 × 5 labels "S[5] = 420".
								txt01_add.TextString= ss+String.Format("{0:000}",S);
								txt01_add.Position=p_sec;
								milevo.acad_Func.add_Ent(txt01_add);
								
							}
						}
					}
				}
				
				// Sites whose total stays 0 get no labels, but their number is still consumed by
				// cntPl.
				if(S_plsh>0){
				DBText txt02_add_N=new DBText();
				txt02_add_N.Height=3.5;
				string sN="S-"+cntPl.ToString();
				txt02_add_N.ColorIndex=6;
				txt02_add_N.TextString= String.Format("{0:#0}",S_plsh)+"="+sN;;
				txt02_add_N.Position=p_plsh;
				milevo.acad_Func.add_Ent(txt02_add_N);
				

				DBText txt02_add=new DBText();txt02_add.Height=3.5;
				txt02_add.ColorIndex=1;
				// The total is rounded to an integer through formatting and parsed back before
				// scaling, for example 12345.6 becomes 12346 and gives Q 1.11114, printed as
				// 1.1111.
				double q_plsh=(int.Parse(String.Format("{0:#0}",S_plsh)))*0.000090;
				txt02_add.TextString= "Q = "+String.Format("{0:#0.0000}",q_plsh)+" Гкал*ч"+sN;
				// The Q label sits 4 units below the site total label.
				txt02_add.Position=new Point3d(p_plsh.X,p_plsh.Y-4,0);
				milevo.acad_Func.add_Ent(txt02_add);
				}
				
				cntPl++;
			}
			

			
		}	
	
    /// <summary>
    /// Works from block references instead of separate texts: each block's "ЭТАЖ" attribute gives
    /// the storey count, and each polyline in its explosion whose center lies inside a site contour
    /// adds area times storeys. The picked fragment block is only required for the command to go
    /// on; every INSERT is processed.
    /// </summary>
    [CommandMethod("PSM_GET_AREA")]
    public void acad_comm_get_area(){
	Entity pl01;bool fl01=false;
	milevo.acad_Func.get_ent("Укажите контур площадки",out fl01,out pl01);if(fl01==false)return;
	
	Entity b_frag;bool fl02=false;
	milevo.acad_Func.get_ent("Укажите блок фрагмента здания",out fl02,out b_frag);if(fl02==false)return;
	List<Entity> ents=new List<Entity>();
	
	milevo.acad_Func.get_Ents_criteria_type("INSERT",ref ents);
	
	
	List<Entity> ents_pl=new List<Entity>();
	string layer01=pl01.Layer.ToString();
	milevo.acad_Func.get_Ents_criteria(layer01,ref ents_pl,true);
	
	int cntPl=1;
	// Only polyline contours are numbered, because cntPl is incremented inside this check.
	foreach(Entity plsh in ents_pl){
	    if(plsh is Polyline){
		
		Point3d p_plsh=milevo.acad_Func.get_ent_center(plsh);
		double S_plsh=0;
		
		// Every block is exploded again for each site contour.
		foreach(Entity e_blk in ents){
		    BlockReference b_ref=e_blk as BlockReference;
		    string s=get_attr_byName(b_ref, "ЭТАЖ");
		    int v_etag=0;
		    // A missing or non-numeric attribute leaves the storey count 0, so its pieces still
		    // get a label but add nothing to the total.
		    try{v_etag=int.Parse(s.Trim());}catch{}
		    
		    
		    DBObjectCollection explcoll=new DBObjectCollection();
		    b_ref.Explode(explcoll);
		    double S=0;
		    bool fl_plB=false;
		    foreach(DBObject dbObj in explcoll){
			// fl_plB depends only on the explosion size: more than two objects marks every label
			// from that block with " (>2)".
			int cnt=explcoll.Count;
			if(cnt>2)fl_plB=true;
			else
			    fl_plB=false;
			if(dbObj is Polyline){
			    Polyline ppp=dbObj as Polyline;
			    Point3d pt_secB=milevo.acad_Func.get_ent_center(ppp);
			    
			    if(point_InPolygone(pt_secB,plsh as Polyline)==0){
				S=(ppp as Polyline).Area*v_etag;
				S_plsh+=S;
				DBText txt01_add=new DBText();
				txt01_add.Height=1.0;
				string ss="S["+v_etag.ToString()+"] = ";
				if(fl_plB)ss+=" (>2)";
				txt01_add.ColorIndex=1;
				txt01_add.TextString= ss+String.Format("{0:#0}",S);
				txt01_add.Position=pt_secB;
				milevo.acad_Func.add_Ent(txt01_add);
			    }
			}
		    }
		}
		if(S_plsh>0){
		    DBText txt02_add_N=new DBText();
		    txt02_add_N.Height=3.5;
		    string sN="S-"+cntPl.ToString();
		    txt02_add_N.ColorIndex=3;
		    txt02_add_N.TextString= String.Format("{0:#0}",S_plsh)+"="+sN;;
		    txt02_add_N.Position=p_plsh;
		    milevo.acad_Func.add_Ent(txt02_add_N);
		    
		    DBText txt02_add=new DBText();txt02_add.Height=3.5;
		    txt02_add.ColorIndex=1;
		    double q_plsh=(int.Parse(String.Format("{0:#0}",S_plsh)))*0.000090;
		    txt02_add.TextString= "Q = "+String.Format("{0:#0.0000}",q_plsh)+" Гкал*ч"+sN;
		    txt02_add.Position=new Point3d(p_plsh.X,p_plsh.Y-4,0);
		    milevo.acad_Func.add_Ent(txt02_add);
		}
	 cntPl++;   
	    }
	}
    }
    
/// <summary>
/// Returns the text of the first attribute whose upper-cased tag equals attName, or the first
/// attribute at all when attName is empty; "" when there is no collection or no match. Because only
/// the tag is upper-cased, attName must be passed in upper case to match.
/// </summary>
public string get_attr_byName(BlockReference blk,string attName){
    
    Autodesk.AutoCAD.DatabaseServices.AttributeCollection attCol=blk.AttributeCollection;
    if(attCol==null)return "";
    
    Document doc =Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
    Database db = doc.Database;
    using (Transaction trx = db.TransactionManager.StartTransaction())
    {
        
        // Returning from inside the loop leaves the using block without Commit; the transaction
        // only reads.
        foreach (ObjectId attId in attCol)
        {
            Object newObj=trx.GetObject(attId, OpenMode.ForRead);
            
            
            AttributeReference attRef = newObj as AttributeReference;
            if(attRef.Tag.ToUpper()==attName || attName=="")return attRef.TextString;
        }
        
        trx.Commit();
    }
    return "";
}
    
   /// <summary>
   /// Returns 0 when the point is inside the polyline outline and -1 otherwise; outlines with two
   /// segments or fewer always count as outside.
   /// </summary>
   public static int point_InPolygone(Point3d p,Polyline pl){
		obmevel.psm_knl.psm_Kernel.piket pol=acadnet_primitive_LoadCoordPolyLine2D(pl as Polyline);
		if(pol.CountSegments()>2)if(pol.InPolygon(p.X,p.Y)==true) return 0;
		
		return -1;
	}
	
	/// <summary>
	/// The first vertex becomes the head piket and each later vertex is added to it in order, so
	/// the chain follows the polyline's vertex order; arc bulges are not carried over.
	/// </summary>
	public static obmevel.psm_knl.psm_Kernel.piket acadnet_primitive_LoadCoordPolyLine2D(Polyline pl){
		
		obmevel.psm_knl.psm_Kernel.piket begPik = new obmevel.psm_knl.psm_Kernel.piket(pl.GetPoint2dAt(0).X,pl.GetPoint2dAt(0).Y, null, null, null, null, "", false);
		int cnt=pl.NumberOfVertices;
		for(int i=1;i<cnt;i++){
		begPik.Add(new obmevel.psm_knl.psm_Kernel.piket(pl.GetPoint2dAt(i).X,pl.GetPoint2dAt(i).Y, null, null, null, null, "", false));
		}
		// A closed polyline's closing side (its first vertex again) belongs to the outline.
		if(pl.Closed)begPik.Add(new obmevel.psm_knl.psm_Kernel.piket(pl.GetPoint2dAt(0).X,pl.GetPoint2dAt(0).Y, null, null, null, null, "", false));
		// The chain is tagged with the polyline's handle string.
		begPik.ID=pl.Handle.ToString();
		return begPik;
	}
    
    /// <summary>
    /// Repeatedly offers the connection names that ppu_any.SelectConnect returns for the current
    /// choice, writes each chosen name as a text at x 0 going up by 2 per entry, and ends on any
    /// non-OK prompt result.
    /// </summary>
    [CommandMethod("PSM_SHEMA")]
	public void acad_comm_shema(){
		{
		Document acDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
		Database acCurDb = acDoc.Database;
		Editor ed = acDoc.Editor;
		
		string stdppu= PPU_VARS.STD_PPU_NAME[0];
		ppu_any pp_new=new ppu_any(stdppu);
		
		
		double yy=0;
		while(true){
			PromptKeywordOptions pko = new PromptKeywordOptions("Что хотите добавить в трассу: ");pko.AllowNone = true;
			// Mode 2 lists are asked for after "Другие..." was chosen; in mode 1 "Другие..." is
			// offered as an extra keyword.
			int connal=stdppu=="Другие..."?2:1;
			List<string> sss=pp_new.SelectConnect(connal);
			foreach(string ss in sss) pko.Keywords.Add(ss);
			if(connal==1)pko.Keywords.Add("Другие...");
			pko.Keywords.Default = sss[0];
			PromptResult pr = ed.GetKeywords(pko);
			if(pr.Status == PromptStatus.OK){
				stdppu=pr.StringResult;
				// Choosing "Другие..." only switches the list mode; nothing is written and pp_new
				// keeps its previous value.
				if(stdppu!="Другие...") 
				{
				DBText txt01=new DBText();txt01.Height=1;
				txt01.TextString=stdppu;txt01.Position=new Point3d(0,yy,0);yy+=2;
				milevo.acad_Func.add_Ent(txt01);
				
				pp_new=new ppu_any(stdppu);
				}
				

			}else return;
		}
		
		}
	}
    
    [CommandMethod("PSM_SCALE_MULTI_ENT")]
		public void acad_comm_ent_scale(){
		
		// A factor of 0, 1 or below zero ends the command with nothing changed.
		double scl01=milevo.acad_Func.get_num("Масштаб");if(scl01==0 || scl01==1 || scl01<0)return;
		List<Entity> EntsList=get_user_ents("Укажите элемент");
		if(EntsList==null)return;
		foreach(Entity ent in EntsList){
		milevo.acad_Func.SetScale_EntById(ent.ObjectId,scl01);
		}
		
	}
[CommandMethod("PSM_LINE_STR")]
		public void acad_comm_ent_str(){
		
		double str01=milevo.acad_Func.get_num("Удлинить на");
		
		List<Entity> EntsList=get_user_ents("Укажите отрезок");
		if(EntsList==null)return;
		// Only the first selected entity's type is checked before all of them are treated as
		// lines.
		if(EntsList[0] is Line){
		foreach(Entity ent in EntsList){
		double len=((ent as Line) as Line).Length;
		// The scale factor stretches the length by the given amount, for example a 10-unit line
		// extended by 2 is scaled by 1.2; a negative amount shortens it.
		double scal01=(len+str01)/len;
		milevo.acad_Func.SetScale_EntById(ent.ObjectId,scal01);
		}
		}
	}
	
/// <summary>
/// For each selected polyline, the intersection points with the selected marks are ordered by
/// distance along the polyline and, when more than two are found, drawn as 0.2-radius circles whose
/// color index follows that order: 1, 2, 3 and so on.
/// </summary>
[CommandMethod("PSM_MAKE_STRUCT_LINE")]
		public void acad_comm_make_str_line(){//отметки и полилиния сеть
			List<Entity> EntsList=get_user_ents("Укажите отметку");
			List<Entity> EntsPL=get_user_ents("Укажите полилинию");
			if(EntsList==null)return;
			if(EntsPL==null)return;
			foreach(Entity ent_pl in EntsPL){
				List<piket> pks=new List<piket>();
				foreach(Entity ent in EntsList){
					Point3d pt=new Point3d(0,0,0);
					if(milevo.acad_Func.cross_ent_pnt(ent_pl,ent,ref pt)){
						piket pk=new piket(pt.X,pt.Y, null, null, null, null, "", false);
						// StartLen holds the distance from the polyline start and is the only key
						// SortByLen uses.
						pk.StartLen=(ent_pl as Polyline).GetDistAtPoint(new Point3d(pk.x,pk.y,0));
						pks.Add(pk);
					}
				}
				if(pks.Count>2){
					SortByLen(ref pks,0,pks.Count-1);
					int cn=1;
					foreach(piket pk in pks){
						Circle cr=new Circle();
						cr.Center=new Point3d(pk.x,pk.y,0);
						cr.Radius=0.2;
						cr.ColorIndex=cn;
						milevo.acad_Func.add_Ent(cr);
						
						cn+=1;
					}
				}
				
			}
		}
	/// <summary>
	/// Sorts elem in place by ascending StartLen between the inclusive indexes First and Last,
	/// partitioning around the middle element and recursing on both sides.
	/// </summary>
	public void SortByLen(ref List<piket>elem,int First,int Last){
		piket otp;
		int L=First;
		int R=Last;
		otp=elem[(First+Last)/2];
		do{
			while(elem[L].StartLen<otp.StartLen) L+=1;
			while(elem[R].StartLen>otp.StartLen) R-=1;
			if(L<=R){
					piket zn=elem[L];
					elem[L]=elem[R];
					elem[R]=zn;
				L+=1;
				R-=1;
			}
		}while(L<=R);
		if(First<R) SortByLen(ref elem,First,R);
		if(L<Last) SortByLen(ref elem,L,Last);
	}
	
/// <summary>
/// Doubles each picked entity until a pick fails or returns nothing.
/// </summary>
[CommandMethod("PSM_SCALE_MAX_2")]
		public void acad_comm_ent_scale_max(){
		while(true){
		bool s01;Entity ent;
		milevo.acad_Func.get_ent("Укажите элемент",out s01,out ent);
		if(s01==false)return;
		if(ent==null)return;
		milevo.acad_Func.SetScale_EntById(ent.ObjectId,2);
		}
	}
	
/// <summary>
/// Halves each picked entity until a pick fails or returns nothing.
/// </summary>
[CommandMethod("PSM_SCALE_MIN_2")]
		public void acad_comm_ent_scale_min(){
		while(true){
		bool s01;Entity ent;
		milevo.acad_Func.get_ent("Укажите элемент",out s01,out ent);
		if(s01==false)return;
		if(ent==null)return;
		milevo.acad_Func.SetScale_EntById(ent.ObjectId,1/2d);
		}
	}
	
	
	
	/// <summary>
	/// Writes one "X,Y" line per polyline vertex to a chosen text file; lines and faces pass the
	/// type check but produce no text, so no dialog opens for them.
	/// </summary>
	[CommandMethod("PSM_EXPORT_COORDS")]
		public void acad_comm_export_coords(){
		string ss="";
		bool user01;Entity ent01;milevo.acad_Func.get_ent("Укажите элемент",out user01,out ent01);
		if(user01)if(acad_entity_isCoors(ent01)){
			if(ent01 is Polyline){
				Polyline pl=ent01 as Polyline;
				for(int i=0;i<=pl.NumberOfVertices-1;i++){
					// Coordinates use the current culture's number format.
					ss+=pl.GetPoint2dAt(i).X.ToString()+","+pl.GetPoint2dAt(i).Y.ToString()+"\r\n";
					}
			}
			
			
			
			if(ss!=""){
		
		SaveFileDialog saveFileDialog1 = new SaveFileDialog();
        saveFileDialog1.Filter = "(Текстовые файлы)|*.txt";
		
		DialogResult dlgR=saveFileDialog1.ShowDialog();
		
		if(dlgR==DialogResult.OK)System.IO.File.WriteAllText(saveFileDialog1.FileName,ss);
		
		
			}
		
		
		}
		}
	/// <summary>
	/// True only for lines, polylines and faces; null gives false.
	/// </summary>
	public bool acad_entity_isCoors(Entity ent){
		if(ent==null)return false; else
		if(ent is Line || ent is Polyline || ent is Face) return true; else
		return false;
	}
    /// <summary>
    /// Aligns the text so it grows away from p toward pt's quadrant; when pt shares p's X or Y, no
    /// branch matches and the alignment is left unchanged.
    /// </summary>
    public void selectPostxt(ref DBText txt,Point3d p,Point3d pt){
	    if(pt.X>p.X && pt.Y>p.Y){txt.HorizontalMode=TextHorizontalMode.TextLeft;txt.VerticalMode=TextVerticalMode.TextBottom;}else
	    if(pt.X<p.X && pt.Y>p.Y){txt.HorizontalMode=TextHorizontalMode.TextRight;txt.VerticalMode=TextVerticalMode.TextBottom;}else
	    if(pt.X<p.X && pt.Y<p.Y){txt.HorizontalMode=TextHorizontalMode.TextRight;txt.VerticalMode=TextVerticalMode.TextTop;}else
	    if(pt.X>p.X && pt.Y<p.Y){txt.HorizontalMode=TextHorizontalMode.TextLeft;txt.VerticalMode=TextVerticalMode.TextTop;}
	}
	
	/// <summary>
	/// Drops the part before the first '_' and joins the rest, then groups the digits as 2, 2, 7
	/// and the remainder separated by ':'. For example "KN_77_01_0001234_56" gives
	/// "77:01:0001234:56".
	/// </summary>
	private string KAD_NUN(string s){
		string res=s;
		try{
		string[] numer=res.Split('_');
		string spi="";
		for(int i=1;i<numer.Length;i++)spi+=numer[i].ToString();
		spi=spi.Replace("_", "");
		
		res="";
			
		res=spi[0].ToString()+spi[1].ToString()+" : ";
			
		res+=spi[2].ToString()+spi[3].ToString()+" : ";
		for(int i=4;i<11;i++)res+=spi[i].ToString();res+=":";
		for(int i=11;i<spi.Length;i++)res+=spi[i].ToString();
		res=res.Replace(" ", "");
		}catch{res="ERROR_KADASTR_NUM["+s+"]";}
		
		return res;
		
	
	
	}
	

[CommandMethod("PSM_MGGT_LOAD")]
		public void COMM_MGGT_LOAD(){
		
		psm_cfunc.FrmMggtConvert frmMggt=new psm_cfunc.FrmMggtConvert();
		frmMggt.Show();
		
		
	}
	
	/// <summary>
	/// Labels each block reference at its center with the formatted number taken from its layer
	/// name, placing the text on that same layer; failures are shown in color 1 with the layer name
	/// in front.
	/// </summary>
	[CommandMethod("PSM_KADASTR_GET_NUMS")]
		public void COMM_GET_KADATSR_NUMS(){
		
		List<Entity> EntList=new List<Entity>();
		milevo.acad_Func.get_Ents_criteria_type("INSERT",ref EntList);
		if(EntList==null)return;
		
		int cnt=1;
		
		foreach(Entity ent in EntList){
			
			string ss=KAD_NUN(ent.Layer);
			DBText txt=new DBText();
			txt.SetDatabaseDefaults();
			txt.Position=milevo.acad_Func.get_ent_center(ent);
			
			string res=ss;
			if(ss.IndexOf("ERROR_KADASTR_NUM")!=-1){
					res=ent.Layer+"["+ss+"]";
					txt.ColorIndex=1;
			}
			
			txt.Layer=ent.Layer;
			txt.TextString=res;
			milevo.acad_Func.add_Ent(txt);
			cnt++;
		}
		
	}
	
	/// <summary>
	/// Settings are loaded with argument "3" only while the shared value is null; a failed load
	/// falls back to a step of 1 and is retried on the next call.
	/// </summary>
	public int GetStepNumCol(){
	
		if(obmevel.psm_knl.psm_Global.psm_Vars.psmSettings ==null)
			obmevel.psm_knl.psm_Global.psm_Vars.psmSettings =obmevel.psm_knl.psm_function_system.sys_Load_Settings("3");

		if(obmevel.psm_knl.psm_Global.psm_Vars.psmSettings!=null)return obmevel.psm_knl.psm_Global.psm_Vars.psmSettings.StepNumCol;
		return 1;
	
	}

[CommandMethod("PSM_COL_ADD_NUM")]
		public void acad_comm_col_num_add(){
		int stepNumColl=GetStepNumCol();
		Document acDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
			if(acDoc==null)return;
			Database acCurDb = acDoc.Database;
		// The outer loop asks for a prefix and start number, and the inner loop places leaders;
		// cancelling a point returns to the prefix prompt, while cancelling or leaving the prefix
		// empty ends the command.
		while(true){
			string pr_s="";
			PromptStatus pr03=milevo.acad_Func.get_str_2023("Нчальный маркер номера колодца",ref pr_s);
			if(pr03!=PromptStatus.OK)return;
			if(pr_s.Trim()=="")return;
			double sum=0;
			PromptStatus pr02=milevo.acad_Func.get_num_2023("Начать с номера",ref sum);
			if(pr02!=PromptStatus.OK)return;
			int current_num=1;
			// The cast truncates, so 3.7 starts numbering at 3.
			try{current_num=(int)sum;}catch{return;}
			Point3d pt=new Point3d(0,0,0);
			Point3d pt2=new Point3d(0,0,0);
			while(true){
				if(milevo.acad_Func.get_pnt("Укажите позицию центра колодца",ref pt)==false)break;
				if(milevo.acad_Func.get_pnt("Укажите позицию полочки выноски с номером колодца",ref pt2)==false)break;
				string s_name=pr_s+current_num.ToString();
				MLeader res_MLeader=null;
				milevo.acad_Func.acadnet_add_MLeader(s_name, pt, pt2, ref res_MLeader, acCurDb, "psm_500", null);
				milevo.acad_Func.add_Ent(res_MLeader);
				// With prefix "K", start 5 and step 2, leaders read K5, K7, K9.
				current_num+=stepNumColl;
			}
		}
		
		
		
		
	}
	
}
//-----------------------------------------------------------------------------------------
}//namespace end
