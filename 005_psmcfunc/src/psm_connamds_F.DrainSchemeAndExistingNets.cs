/*
 * AutoCAD commands for designing storm sewers and reading existing networks, written as part of
 * one partial class. The storm-sewer commands share the static ManagerData_VDS state.
 * COMM_TRS_VDS_SHOW fills its scheme list, and the table, leader and recalculation methods only
 * read that list, so they depend on SHOW having run first. Existing-network data comes from entity
 * xdata through a chain of calls: acadnet_primitive_read_XdataByID, then acadnet_load_data, then
 * read_Exist_Net_GetXdata and GET_EXIST_NODE, and finally COMM_EXIST_COMMS_SET, which builds a
 * pipe from two such nodes. The remaining commands renumber well leaders, check drops between
 * pipes, mark chainage, build a horizontal directional drilling (ГНБ) profile, parse diameters and
 * plot points from a file.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Runtime;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using acadApp = Autodesk.AutoCAD.ApplicationServices.Core.Application;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.EditorInput;
using obmevel.psm_knl.psm_Global;
using obmevel.psm_knl.psm_Kernel;
using System.IO;
using static obmevel.psm_knl.psm_acad_Global;
using System.Windows.Forms;
using System.Data.Odbc;
using System.Data.SqlClient;
using System.Globalization;
using System.Net.NetworkInformation;
using System.Xml.Linq;
using milevo;
using psm_data_panshet;
using static milevo.acad_Func;
using Autodesk.AutoCAD.GraphicsSystem;
using Autodesk.AutoCAD.EditorInput.AcadCustom;
using System.Management;
using psm_cfunc;
using Point3d = Autodesk.AutoCAD.Geometry.Point3d;

namespace psm_cfunc {
public partial class psm_connamds_F
{
	[CommandMethod("PSM_TRS_VDS_SHEMA_DIA")]
	public void COMM_TRS_VDS_SHOW()
	{
		Trasses todosCollctr = psm_Vars.PrTrasses;
		List<Trassa> todosTrss = 
			todosCollctr.FindByType("Дождевая канализация");
		// Only storm-sewer routes whose peresLock is not "Да" take part in the calculation.
		todosTrss = todosTrss.FindAll(x => x.peresLock != "Да");
		int Q_mode = 1;
		if (todosTrss == null) return;
		if (todosTrss.Count == 0)
		{
			MessageBox.Show("Нет трасс водосточных сетей для гидравлического расчета");
			return;
		}
		
		// int.TryParse writes 0 into Q_mode when the first character of the setting is not a
		// digit, so the default of 1 survives only when that character parses.
		int.TryParse(psm_Vars.psmSettings.Q_VDS_mode[0].ToString(), out Q_mode);
		// Basin areas are gathered for every route before the manager is reset and run, so Сalc
		// sees up-to-date areas.
		foreach (Trassa trss in todosTrss)
			acad_Func.GET_BASSEIN_AREA(trss);
		string kon_trs = "";
		ManagerData_VDS.init_data();
		ManagerData_VDS.trss = todosTrss;
		ManagerData_VDS.Сalc(ref kon_trs, Q_mode);
		if (ManagerData_VDS.shems != null)
		{
			// The parameter form is created once and reused, and each run reloads its tree with
			// the new schemes.
			if (psm_vars.fQ == null)
				psm_vars.fQ = new FrmQParam();
			psm_vars.fQ.loadTree(ManagerData_VDS.shems);
			psm_vars.fQ.Show();
		}
	}

	public void COMM_VDS_Q_ML_TO_PLAN()
    {
		Document doc = acadApp.DocumentManager.MdiActiveDocument;
		if (doc == null) return;
		Database db = doc.Database;
		foreach (Shema_VDS shm in ManagerData_VDS.shems)
        {
			if (shm != null)
            {
				foreach(Potok pot in shm.pots)
                {
					piket pik = pot.Mytrb.AXE.PlanSegment;
					// These two lines give the midpoint of the plan segment: for x = 10 and a base
					// x of 30, the result is 10 + 20/2 = 20.
					double xx = Math.Min(pik.x, pik.GetBase().x) + Math.Abs(pik.x - pik.GetBase().x)/2;
					double yy = Math.Min(pik.y, pik.GetBase().y) + Math.Abs(pik.y - pik.GetBase().y)/2;
					Point3d pnt1 = new Point3d(xx, yy, 0);
					// The leader runs from the segment midpoint to a point offset by 5 in both X
					// and Y, and carries the flow's Report_ML text.
					Point3d pnt2 = new Point3d(xx + 5, yy + 5, 0);
					MLeader mlead = null;
                    acadnet_add_MLeader(pot.Report_ML, pnt1, pnt2, ref mlead, db);
					if (mlead != null)
						acad_Func.add_Ent(mlead);
				}
            }
        }
    }

	public void COMM_VDS_Q_OUT_TAB()
	{
		char sep = '\t';
		// заголовок таблицы
		string vdsHeader = $"Интервал{sep}Бассейн{sep}" +
					$"Площ. уч., м2 {sep}" +
					$"Площ. общ., м2 {sep}" +
					$"Ф{sep}" +
					$"Длина, м{sep}" +
					$"Матер., м{sep}" +
					$"Диам. вн., мм{sep}" +
					$"Уклон{sep}" +
					$"Vр, м/с{sep}" +
					$"t1, мин.{sep}" +
					$"t2, мин.{sep}" +
					$"n{sep}" +
					$"A{sep}" +
					$"Qр, л/с{sep}" +
					$"Qтр, л/с\r\n";
		string table_data = "";
		// The header is written once for each scheme, including null schemes, so the clipboard
		// holds one titled block per scheme.
		foreach (Shema_VDS rr in ManagerData_VDS.shems)
        {
			table_data += vdsHeader;
			if (rr != null)
			{
				foreach (Potok pot in rr.pots)
					table_data += pot.Report_TB;
			}
		}
		Clipboard.SetText(table_data);

	}

	public void COMM_VDS_Q_CALC()
    {
		foreach (Shema_VDS rr in ManagerData_VDS.shems)
		{
			if (rr != null)
			{
				// Any message that EXECUTE_SHEMA returns in kon_shem is discarded here.
				string kon_shem = "";
				rr.EXECUTE_SHEMA(ref kon_shem);
			}
		}
	}



	[CommandMethod("PSM_TRS_VDS_SHEMA_S")]
	public void COMM_TRS_VDS_SHEMA()
	{
		Entity pline = null;
		bool ok;
		acad_Func.get_ent("Выберите контур бассейна", out ok, out pline);
		if (!ok) return;
		List<Entity> lisen = new List<Entity>();
		// Every entity with the same DXF type and layer as the picked contour is treated as a
		// basin outline.
		acad_Func.get_Ents_criteria_type_layer(pline.GetRXClass().DxfName, pline.Layer, ref lisen);
		if (lisen.Count == 0) return;
		Trasses todosCollctr = psm_Vars.PrTrasses;
		List<Trassa> todosTrss =
			todosCollctr.FindByType("Дождевая канализация");
		int dko = 0;
		foreach (Trassa trss in todosTrss)
		{
			trss.AXE.Reset();
			// The counter i pairs each axis picket with the pipe at the same position in Trubs.
			int i = 0;
			while (trss.AXE.MoveNext())
			{
				piket pk = trss.AXE.Current;
				foreach (Entity pol in lisen)
				{
					var buff = acadnet_primitive_LoadCoordPolyLine2D(pol as Polyline);
					// The first outline that contains the picket wins, and its handle becomes the
					// pipe's Bassein_ID; dko counts the pickets that were assigned a basin.
					if (buff.InPolygon(pk.x, pk.y))
					{
						trss.Trubs[i].Bassein_ID = pol.Handle.ToString();
						dko++;
						break;
					}
				}
				i++;
			}
			// Each route is saved even when none of its pickets fell inside an outline.
			trss.SaveLocal_Data_Segments(false, false, false);
		}
        if (dko > 0)
        {
			MessageBox.Show("Найдено " + dko.ToString() + "\n элементов бассейнов для участков сетей");
			if (psm_vars.fQ != null)
				psm_vars.fQ.Show();
		}
		
	}

    [CommandMethod("PSM_TRS_COL_RENAME")]
    public void COMM_COL_RENAME()
    {
        Trassa tr = psm_Vars.ActiveTrassa;
        if (tr == null)
            return;
        if (psm_Vars.ActiveTrassaIndex < 0)
            return;
        if (!tr.isNVK())
            return;
        int numb = (int)acad_Func.get_num("Начать с номера");
        bool ok;
        Entity en1 = null;
        acad_Func.get_ent("Укажите начальную мультивыноску", out ok, out en1);
        if (en1 == null)
            return;
        if (!(en1 is MLeader))
            return;
        // The start and end leaders are remembered by ObjectId so they can be matched among all
        // leaders that share their type and layer.
        ObjectId start_ml_id = ((DBObject)en1).ObjectId;
        ObjectId final_num_id;
        Entity en2 = null;
        acad_Func.get_ent("Укажите конечную мультивыноску", out ok, out en2);
        if (en2 == null)
            return;
        if (!(en2 is MLeader))
            return;
        final_num_id = ((DBObject)en2).ObjectId;

        // проверить попала ли конечная точка в траcсу
        bool todo_final = false;
        var col_res = new List<MLeader>();
        List<Entity> mlds = new List<Entity>();
        acad_Func.get_Ents_criteria_type_layer(en1.GetRXClass().DxfName, en1.Layer, ref mlds);

        double restr = psm_Vars.psmSettings.DopuskPlanLen;
        bool POS_BEGIN = false;
        // Pipes are walked in route order. A leader counts when it lies within DopuskPlanLen of a
        // pipe's plan point on both X and Y, and collection begins at the start leader.
        foreach (Communic comm in psm_Vars.ActiveTrassa.Trubs)
        {
            if (todo_final)
                break;
            foreach (var e in mlds)
            {
                var pln_pnt = comm.AXE.PlanSegment;
                Point3d pnt = new Point3d(0, 0, 0);
                if (getPOSML(e as MLeader, ref pnt))
                {
                    if ((Math.Abs(pnt.X - pln_pnt.x) < restr) &&
                        (Math.Abs(pnt.Y - pln_pnt.y) < restr))
                    {
                        var ee_ml = e as MLeader;
                        if (POS_BEGIN == false)
                            POS_BEGIN = (start_ml_id == ee_ml.ObjectId);
                        if (POS_BEGIN)
                        {
                            col_res.Add(ee_ml);
                            if (todo_final == false)
                                todo_final = (ee_ml.ObjectId == final_num_id);
                        }
                    }
                    // For the last pipe of the route, leaders near the segment's base point are
                    // also accepted, so the final well can be reached; these leaders are added
                    // even before the start leader has been seen.
                    if (todo_final == false)
                    {
                        var next_col = comm.GetNextTrb(1);
                        if (next_col == null)
                        {
                            if ((Math.Abs(pnt.X - pln_pnt.GetBase().x) < restr) &&
                                (Math.Abs(pnt.Y - pln_pnt.GetBase().y) < restr))
                            {
                                var ee_ml = e as MLeader;
                                col_res.Add(ee_ml);
                                todo_final = (ee_ml.ObjectId == final_num_id);
                            }
                        }
                    }
                }
            }
        }

        // есть ли конечная точка
        if (col_res.Count == 0)
        {
            MessageBox.Show("Элементы для изменения номеров не найдены");
            return;
        }

        // Nothing is renumbered unless the end leader was reached. Collected leaders then keep
        // their text prefix and get consecutive numbers, so three leaders starting at 5 become 5,
        // 6 and 7.
        if (todo_final)
        {
            foreach (var bb in col_res)
            {
                string kon_s = bb.MText.Contents;
                string kon_num = GetSubStrBeforeNumRight(kon_s);
                acadnet_Primitive_Mleader_SetText(((DBObject)bb).ObjectId,
                    kon_num + numb.ToString(), null);
                numb++;
            }
        }
    }


    public void acadnet_Primitive_Mleader_SetText(ObjectId id, string s, Database db)
    {
        Document doc = acadApp.DocumentManager.MdiActiveDocument;
        if (doc == null) return;
        if (db == null) db = doc.Database;
        using (DocumentLock docLock = doc.LockDocument())
        {
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                try
                {
                    // The leader is opened even on a locked layer. Its MText is cloned, edited and
                    // assigned back after UpgradeOpen. Any error is swallowed without a commit, so
                    // the transaction is dropped on dispose.
                    MLeader txt = (MLeader)tr.GetObject(id, OpenMode.ForRead, false, true);
                    MText txt2 = (MText)txt.MText.Clone();
                    txt2.Contents = s;
                    txt.UpgradeOpen();
                    txt.MText = txt2;
                    tr.Commit();
                }
                catch { }
            }
        }
    }


    [CommandMethod("PSM_TRS_PEREPAD_CONTROL")]
	public void COMM_PEREPAD_CONTROL()
	{
		string resS = "";
		foreach (Trassa trs in psm_Vars.PrTrasses)
		{
			if (trs.IsSamotek(false))
			{
				foreach (Communic col_cur in trs.Trubs)
				{
					Communic col_next = col_cur.GetNextTrb(1);
					if (col_next !=null)
					if (col_next.IsColVis(false))
					{
						// The drop is measured from the base elevation of the current pipe to the
						// start elevation of the next pipe plus its inner diameter/1000. For
						// example, 100.80 against 99.90 + 300/1000 gives 0.60, which is over the
						// 0.5 limit, so a row is written.
						double bot_cur = col_cur.AXE.GetBase().H1.H;
						double top_next = col_next.AXE.H1.H + col_next.innerDia/1000;
						double raznica = Math.Abs(bot_cur - top_next);
						if (raznica > 0.5)
							resS += trs.SolutionName + "\t" + col_next.dtColLeft.Col_Number +
								"\t" + string.Format("{0:0.00}", raznica) + "\r\n";
					}
				}
			}
		}
		// The clipboard is written only when at least one drop was found.
		if (resS != "")
			Clipboard.SetText(resS);
    }



    [CommandMethod("PSM_TRS_PIKET_100")]
	public void COMM_TRS_PIKET_100()
	{
		if (!CONTROL_TRASSA(true))
			return;
		foreach (Trassa trs in psm_Vars.PrTrasses)
		{
			Document doc = acadApp.DocumentManager.MdiActiveDocument;
			Entity pl = null;
			acad_Func.get_obj_ByHandle(trs.AXE.ID, doc, ref pl);
			if (pl != null)
			{
				Polyline poly = pl as Polyline;
				double curLength = trs.dobavkaLEN;
				// Numbering continues from the route's added start length. With dobavkaLEN = 250,
				// num starts at 3, so ПК3 lies 50 along the polyline and ПК4 lies at 150.
				int num = (int)Math.Truncate((curLength) / 100) + 1;
				acadnet_Add_laeyer("_PSM_TRS_PIKET_100");
				// The loop ends only when GetPointAtDist throws, which happens when the distance
				// passes the end of the polyline.
				while (true)
				{
					try
					{
						double de = 5;
						Point3d pntP = poly.GetPointAtDist(num * 100 - curLength);
						MLeader mlTxt = null;
						acad_Func.acadnet_add_MLeader("ПК" + num.ToString(),
							new Point3d(pntP.X, pntP.Y, 0),
							new Point3d(pntP.X + de, pntP.Y + de, 0), ref mlTxt);
						ObjectId idn = acad_Func.add_Ent(mlTxt);
						acad_Func.SetLayer_ent(idn, "_PSM_TRS_PIKET_100");
						num++;
					}
					catch
					{
						break;
					}
				}
			}
		}
	}

    [CommandMethod("PSM_TRS_GET_PROFIL")]
	public void COMM_TRS_GET_PROFIL()
	{
		try
		{
			if (psm_Vars.ActiveTrassa == null)
			{
				MessageBox.Show("Ошибка 7 Трасса не выбрана.");
				return;
			}
			if (psm_Vars.ActiveTrassa.IsGNB == false)
			{
				MessageBox.Show("Тип трассы должен быть ГНБ.");
				return;
			}
			Entity plin = null;
			bool ok;
			acad_Func.get_ent("Выберите полилинию", out ok, out plin);

			Point3d bp = new Point3d(0, 0, 0);
			if (!acad_Func.get_pnt("Базовая точка", ref bp))
				return;
			double OtMetkaZ = acad_Func.get_num("Отметка земли в начале профиля");
			double sca = acad_Func.get_num("Масштаб");
			// The selection result is checked only after all prompts have been answered.
			if (!ok)
				return;
			if (!(plin is Polyline))
				return;

			Polyline pl = plin as Polyline;
			Trassa trss = new Trassa();
			trss.ControlSPnt = new arrPikets();
			double work = psm_Vars.ActiveTrassa.WorkR;
			double curDL = 0;
			// The polyline is sampled every WorkR of the active route until GetPointAtDist throws.
			// For example, p = (110, 52), a base of (100, 50), a scale of 2 and a ground level of
			// 150 give the picket (20, 154).
			while (true)
			{
				try
				{
					Point3d p = pl.GetPointAtDist(curDL);
					curDL += work;
					// Offsets from the base point are scaled. The ground level is added to Y
					// after scaling, so profile Y becomes an elevation.
					piket pk = new piket((p.X - bp.X) * sca, (p.Y - bp.Y) * sca + OtMetkaZ);
					trss.ControlSPnt.Add(pk);
				}
				catch
				{
					break;
				}
			}

			psm_Vars.ActiveTrassa.GET_POINTS_GNB(trss.ControlSPnt);

			FUNC.FmainShow();
			return;
		}
		catch
		{
			return;
		}
	}

	[CommandMethod("PSM_TRS_INIT")]
	public void COMM_TRS_INIT()
	{
		if (CONTROL_TRASSA(true))
		{
			FrmStartData frmRep = new FrmStartData();
			frmRep.Show();
		}
	}
	/// <summary>
	/// The ref argument is replaced only when both points and both well labels are read
	/// successfully; any early return leaves it unchanged.
	/// </summary>
	public void COMM_EXIST_COMMS_SET(ref Communic comm)
	{
		piket pk = null;
		Point3d pik1 = new Point3d(0, 0, 0);
		if (!acad_Func.get_pnt("Укажите 1 точку сети", ref pik1))
			return;
		Entity en1;
		bool ok;
		acad_Func.get_ent("Укажите номер колодца 1 точки ", out ok, out en1);
		if (!ok)
			return;
		Net_Node buff = read_Exist_Net_GetXdata(en1);
		if (buff == null)
		{
			MessageBox.Show("Ошибка 95 Данные узла не получены.");
			return;
		}
		else
		{
			// GetConnect is retried until it yields a picket, and this loop has no other exit.
			while (pk == null)
			{
				pk = GetConnect(buff, pik1);
			}
		}
		
		piket pk2 = null;
		Point3d pik2 = new Point3d(0, 0, 0);
		if (!acad_Func.get_pnt("Укажите 2 точку сети", ref pik2))
			return;
		Entity en2;
		acad_Func.get_ent("Укажите номер колодца 2 точки ", out ok, out en2);
		if (!ok)
			return;
		Net_Node buff2 = read_Exist_Net_GetXdata(en2);
		if (buff2 == null)
		{
			MessageBox.Show("Ошибка 95 Данные узла не получены.");
			return;
		}
		else
		{
			while (pk2 == null)
			{
				pk2 = GetConnect(buff2, pik2);
			}
		}

		// fin is the same object as pk, so pk2 is appended to the first picket itself. The pipe's
		// Specif and DiaS_peres then come from that picket's H2 value.
		piket fin = pk;
		fin.Add(pk2);
		comm = new Communic(fin, false, true, false);
		comm.Specif = "d=" + pk.H2.H.ToString();
		comm.DiaS_peres = pk.H2.H.ToString();
		comm.EditPikets = true;
    }

	public Net_Node GET_EXIST_NODE(string rec_node)
    {
		string number="";
		// A record holds tab-separated fields: number, bottom level, top level, X, Y and item
		// name.
		string[] mm = rec_node.Split(new char[] {'\t'});
		double z1=-999;
		double z2=-999;
		double x = 0;
		double y = 0;
		string itemName = "";
		string val_z = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;
		try
		{
			number = mm[0];
			//  fix float
			double.TryParse(mm[1].Trim().Replace(",", val_z).Replace(".", val_z), out z1);
			double.TryParse(mm[2].Trim().Replace(",", val_z).Replace(".", val_z), out z2);
			// The item name is read before X and Y, so a record with only five fields keeps its
			// number and levels but leaves X and Y at 0.
			itemName = mm[5];
			double.TryParse(mm[3].Trim().Replace(",", val_z).Replace(".", val_z), out x);
			double.TryParse(mm[4].Trim().Replace(",", val_z).Replace(".", val_z), out y);
		}
		catch { }
		Net_Node resVal= new Net_Node(number, new point2d(x, y),
			itemName, new p_descrH(z1, "дно"), new p_descrH(z2, "к.к."), "");
		return resVal;
    }
    public Net_Node read_Exist_Net_GetXdata(Entity e)
    {
		Net_Node res = null;
		object[] data = null;
		// data[0] is the application name, because acadnet_load_data copies from that entry
		// onward; the node record is therefore data[1] and the line list is data[3].
		acadnet_primitive_read_XdataByID(((DBObject)e).ObjectId, ref data, "ДАННЫЕ ПО ПЛАНШЕТУ");
		if (data != null)
		{
			string[] ddd = null;
			try
			{
				// A missing or non-string data[3] leaves ddd null, and the method then returns
				// null.
				ddd = (data[3] as string).Split(new char[] { '\n' });
			}
			catch { }
			if (ddd != null)
			{
				for (int i = 0; i < ddd.Length; i++)
					try
					{
						string dir_s = "";
						string t = ddd[i];
						//Добавить линию
						string[] ttt = t.Split(new char[] { '\t' });
						int tempdIA = 0;
						int.TryParse(ttt[1], out tempdIA);
						// The node is built lazily from the first line that gets past the diameter
						// read, so a list without such a line yields null.
						if (res == null)
						{
							res = GET_EXIST_NODE(data[1] as string);
						}
						if (res != null)
						{
							Net_Line bb2 =
									new Net_Line(ttt[0], new point2d(tempdIA, 0), dir_s,
									new p_descrH(Convert.ToDouble(ttt[4]), ttt[5]), null);
							res.cAdd(bb2);
						}
					}
					catch { }
			}
		}
		return res;
	}
	/// <summary>
	/// Чтение данных присоединения 
	/// </summary>
	public  bool acadnet_primitive_read_XdataByID(ObjectId id, ref object[] data, string AppName)
	{
		Document doc = acadApp.DocumentManager.MdiActiveDocument;
		if (doc == null) return false;
		Database db = doc.Database;
		using (Transaction tr = db.TransactionManager.StartTransaction())
		{
			try
			{
				// Casting to Entity throws for a non-entity object, and the catch turns that into
				// false.
				DBObject acadEnt = (Entity)(tr.GetObject(id, OpenMode.ForRead, false, true));
				ResultBuffer rb;
				rb = (acadEnt as Entity).XData;
				if (rb != null)
				{
					TypedValue[] tvArr = rb.AsArray();
					if (!acadnet_load_data(ref data, tvArr, AppName))
					{
						tr.Commit();
						return false;
					}
					// The success path returns without Commit; since the object was only read, the
					// transaction is simply disposed.
					return true;
				}
				else
					tr.Commit();
				return false;
			}
			catch
			{
				tr.Commit();
				return false;
			}
		}
	}

	public bool acadnet_load_data(ref object[] data, TypedValue[] arr, string AppName)
	{
		try
		{
			int i, j, count;
			int start_pos = -1;
			if (AppName == "")
				start_pos = 0;
			// The first entry whose value text equals AppName marks the start, and a null value
			// throws and yields false.
			for (i = 0; i < arr.Length; i++)
			{
				if (AppName == arr[i].Value.ToString())
				{
					start_pos = i;
					break;
				}
			}
			if (start_pos == -1)
				return false;
			// The copy includes the AppName entry itself: with 5 entries and the name at index 1,
			// data gets 4 slots and data[0] holds the name.
			count = arr.Length - start_pos - 1;
			Array.Resize(ref data, count + 1);
			j = 0;
			for (i = start_pos; i < arr.Length; i++)
			{
				data[j] = arr[i].Value;
				j++;
			}
			return true;
		}
		catch
		{
			return false;
		}
	}



	public static bool IsNumeric(string s)
	{
		double output;
		// Parsing uses the current culture, so a single '.' or ',' does not count as numeric.
		return double.TryParse(s, out output);
	}

	/// <summary>
	/// Returns the digits that follow the first '=', from "D=" on, which starts with a number. For
	/// example, "H=2 Ø D=315 L=20" gives 315. 200 is returned when there is no "D=" or no digits follow.
	/// </summary>
	public int findDia(string txt)
	{
		txt = txt.ToUpper().Replace(" ", "");
		string dShema = "D=";
		if (txt.IndexOf(dShema) != -1)
		{
			string[] mm = txt.Substring(txt.IndexOf(dShema)).Split(new char[] { '=' });
			// The piece before the first '=' is skipped. A piece with no leading digits makes
			// Convert.ToInt32("") throw, and the next piece is tried instead, so "D=ABC=40" gives
			// 40.
			foreach (string m in mm.Skip(1))
			{
				string m2 = "";
				try
				{	
					foreach (char c in m)
					{
						if (!IsNumeric(c.ToString()))
							break;
						m2 += c.ToString();
					}
					return Convert.ToInt32(m2);
				}
				catch
				{
					continue;
				}
			}
			return 200;
		}
		return 200;
	}

    [CommandMethod("PSM_FIND_DIA")]
	public void COMM_TEST_DIA()
	{
		// The command keeps prompting until the user cancels or picks something that is not a
		// multileader.
		while (true)
		{
			bool ok;
			Entity ml = null;
			acad_Func.get_ent("Укажите выноску", out ok, out ml);
			if (!ok)
				break;
			if (!(ml is MLeader))
				break;
			var ml1 = ml as MLeader;
			string txt = ml1.MText.Text;
			System.Windows.Forms.MessageBox.Show(txt + "\n" +
				findDia(txt).ToString());
		}
	}
	[CommandMethod("PSM_CIRCLE_FROM_FILE")]
	public void COMM_MAKE_CIRCLE()
	{
		System.Windows.Forms.OpenFileDialog dlg =
			   new System.Windows.Forms.OpenFileDialog();

		// выбор в диалоге файла с данными для ввода
		if (dlg.ShowDialog() == System.Windows.Forms.DialogResult.OK)
		{
			if (dlg.FileName != null)
			{
				// The file is read with the Windows-1251 code page. Column 1 is Y and column 2 is
				// X, so the order of the coordinates is swapped.
				string[] RL = System.IO.File.ReadAllLines(dlg.FileName,
							   Encoding.GetEncoding(1251));
				var resColl_ = new List<Entity>();
				foreach (string MyStr in RL)
				{
					string[] pp = MyStr.Split('\t');
					if (pp.Length < 3)
						continue;
					try
					{
						// Lines with fewer than three fields or with numbers that do not parse are
						// skipped. Each kept line gives a radius-1 circle and a 3.5-high label
						// offset by 1 in X and Y.
						string ddd = pp[0];
						string separator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;
						double YY = Convert.ToDouble(pp[1].Replace(",", separator).Replace(".", separator));
						double XX = Convert.ToDouble(pp[2].Replace(",", separator).Replace(".", separator));
						Circle cir = new Circle(new Point3d(XX, YY, 0), new Vector3d(0, 0, 1), 1);
						resColl_.Add(cir);
						DBText dbp = new DBText();
						dbp.Position = new Point3d(XX + 1, YY + 1, 0);
						dbp.TextString = pp[0];
						dbp.Height = 3.5;
						resColl_.Add(dbp);
					}
					catch
					{
						continue;
					}
				}
				// All circles and labels are added in one batch after the whole file has been
				// read.
				acad_Func.add_Ents(resColl_);

			}

		}
	}

	public double MyAng(Point2d p1, Point2d p2)
	{
		double vx = p2.X - p1.X;
		double vy = p2.Y - p1.Y;
		// Atan2 returns the direction from p1 to p2 in radians within (-π, π]; for example, (0, 0)
		// to (0, 1) gives π/2.
		return (Math.Atan2(vy, vx));
	}
}
}
