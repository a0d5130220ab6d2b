using System;
using System.Collections.Generic;
using System.IO;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;
using Point3d = Autodesk.AutoCAD.Geometry.Point3d;
namespace milevo
{
	// The helpers 006 renrolia calls under these names.
	public static partial class acad_Func
	{
		/// <summary>
		/// Объект текущего документа по его id; null, если его нет
		/// </summary>
		public static Entity get_entByID(ObjectId id)
		{
			Entity ent = null;
			get_obj_ByID(id, Application.DocumentManager.MdiActiveDocument, ref ent);
			return ent;
		}
		/// <summary>
		/// Добавляет сущность в пространство модели и возвращает ее id через id
		/// </summary>
		public static void add_EntID(Entity ent, ref ObjectId id)
		{
			id = add_Ent(ent);
		}
		/// <summary>
		/// Добавляет сущности в пространство модели; непустое имя слоя (слой создается при отсутствии) ставится им всем
		/// </summary>
		public static void add_Ents(List<Entity> ents, string layer)
		{
			if (layer != "")
			{
				acadnet_Add_laeyer(layer);
				foreach (Entity e in ents)
					if (e != null) e.Layer = layer;
			}
			add_Ents(ents);
		}
		/// <summary>
		/// Сдвигает сущность на dx, dy, dz
		/// </summary>
		public static void move_ent(ref Entity ent, double dx, double dy, double dz)
		{
			ent.TransformBy(Matrix3d.Displacement(new Vector3d(dx, dy, dz)));
		}
		/// <summary>
		/// Расстояние между точками в плане
		/// </summary>
		public static double get_Dist2d(Point3d p1, Point3d p2)
		{
			return Math.Sqrt((p2.X - p1.X) * (p2.X - p1.X) + (p2.Y - p1.Y) * (p2.Y - p1.Y));
		}
		/// <summary>
		/// Сущности пространства модели того же DXF типа, что и образец; при byLayer - на его слое, при byColor - его цвета
		/// </summary>
		public static void get_Ents_criteriaByTypeOrColor(Entity sample, ref List<Entity> list, bool byLayer, bool byColor)
		{
			List<Entity> same = new List<Entity>();
			get_Ents_criteria_type(sample.GetRXClass().DxfName, ref same);
			foreach (Entity e in same)
				if ((!byLayer || e.Layer == sample.Layer) && (!byColor || e.ColorIndex == sample.ColorIndex))
					list.Add(e);
		}
		/// <summary>
		/// Записывает сущности в новый файл fileName, созданный по шаблону templateName
		/// </summary>
		public static void add_ents_to_file(ref List<Entity> ents, string templateName, string fileName)
		{
			Database db = new Database(false, true);
			db.ReadDwgFile(templateName, FileShare.Read, false, null);
			db.CloseInput(true);
			List<Entity> copies = new List<Entity>();
			foreach (Entity e in ents) copies.Add(e.Clone() as Entity);
			add_Ents_db(copies, ref db);
			db.SaveAs(fileName, DwgVersion.AC1027);
		}
	}
}
