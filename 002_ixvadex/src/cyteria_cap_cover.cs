using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using ixvadex.CYTERIA_KKC;
using cyteria_alphavit = psm_cfunc.psm_alphavit;
using System;
using System.Collections.Generic;
using System.Windows.Forms;


namespace ixvadex
{
	public static class cyteria_cap_cover
	{
		/// <summary>
		///  Класс для хранения элемента орнамента
		/// </summary>
		public class OrnamentImage
		{
			/// <summary>
			/// Имя блока модели
			/// </summary>
			public string nameBlk; //имя блока модели элемента
			public List<Entity> elems = new List<Entity>(); //список элементов модели
			/// <summary>
			/// Конструктор - создаёт объект из списка объектов и наименования таких объектов
			/// </summary>
			/// <param name="items">список объектов</param>
			/// <param name="name">наименование</param>
			public OrnamentImage(List<Entity> items, string name)
			{
				elems.AddRange(items);
				nameBlk = name;
			} 
			/// <summary>
			/// Конструктор - создаёт объект из массива объектов и наименования таких объектов
			/// </summary>
			/// <param name="items">массив объектов</param>
			/// <param name="name">наименование</param>
			public OrnamentImage(Entity[] items, string name)
			{
				elems.AddRange(items);
				nameBlk = name;
			}
		}

		#region  КЛАССЫ ДЛЯ РАБОТЫ С КРЫШКАМИ
		/// <summary>
		/// Размеры для крышек
		/// </summary>
		public static class cyteria_cover
		{
			/// <summary>
			/// Высота основной части крышки
			/// </summary>
			const double h = 5;
			#region  ОСНОВАНИЕ 

			const double hLuk = 10;
			const double rLuk = 300;
			const double rmin = 293;
			const double rcnt1 = 100;
			const double rcnt2 = 92;
			const BooleanOperationType plus3d = BooleanOperationType.BoolUnite;
			const BooleanOperationType minus3d = BooleanOperationType.BoolSubtract;
			#endregion
			/// <summary>
			/// Блок решётки
			/// </summary>
			static BlockReference vds_resh;

			/// <summary>
			/// Создаёт крышку для люка
			/// </summary>
			/// <param name="litera"> Литера крышки</param>
			/// <param name="Cnt"> Количество ушек</param>
			/// <param name="CodeOrmanetImage"> Код орнамента (0 - без орнамента/1-ВОЛНА/2-ЛЕПЕСТКИ/3-СОЛНЦЕ)</param>
			/// <param name="pet">Номер пикета</param>
			/// <param name="ms">Масштаб</param>
			/// <returns>Блок крышки</returns>
			public static BlockReference sborka(string litera, int Cnt, int CodeOrmanetImage, int pet, double ms)
			{
				// The shared list is cleared at the start of every assembly, so each call builds
				// from an empty set; a nested call that adds to imgs must come after this line.
				imgs.Clear();
				litera = litera.ToUpper();
				// Lugs are added before the letter and the ornament, so they come first in the
				// element array passed to the block builder.
				AddUho(Cnt, pet);
				// Matching is exact after upper-casing; an unknown letter adds no marking, but the
				// block is still built and named with the "__" prefix.
				switch (litera)
				{
					case "Д":
						imgs.Add(Rus__D.Clone() as Entity);
						break;
					case "В":
						imgs.Add(Rus__V.Clone() as Entity);
						break;
					case "ТС":
						imgs.Add(Rus_TS.Clone() as Entity);
						break;
					case "ГТС":
						imgs.Add(RusGTS.Clone() as Entity);
						break;
					case "К":
						imgs.Add(Rus__K.Clone() as Entity);
						break;
					case "РЕШ":
						// create_cover_resh also pushes a "Д" letter into imgs itself, so the
						// grate case gets two entries from one call.
						imgs.Add(create_cover_resh(Cnt));
						break;
				}
				// AddOrnament_image adds the cover base only with an ornament: code 0 gives a
				// lettered cover its base here, while the grating is its own base.
				if (CodeOrmanetImage == 0 && litera != "РЕШ")
					Add_cover_base();
				AddOrnament_image(CodeOrmanetImage);// Создаём орнамент для дальнейшего включения выбранного в модель
				var name = SelectNameBlk(litera, Cnt, CodeOrmanetImage, pet);
				BlockReference RefCover = acad_lib.CREATE_BLOCK_ELEMENTS(imgs.ToArray(), name, p0, ms);
				return RefCover;
			}
			/// <summary>
			/// Выбор наименования блока получаемой сборке
			/// </summary>
			/// <param name="Litera"> Литера</param>
			/// <param name="Cnt">  Количество ушек</param>
			/// <param name="codeOrn">  Код орнамента</param>
			/// <param name="pet"> Номер пикета </param>
			/// <returns>Наименование блока</returns>
			private static string SelectNameBlk(string Litera, int Cnt, int codeOrn, int pet)
			{
				string name = "__";
				if (Litera == "К") name = "K1_";
				if (Litera == "ДК") name = "K2_";
				if (Litera == "ТС") name = "TPS_";
				if (Litera == "РЕШ") name = "RESH_";
				if (Litera == "ГТС") name = "GTS_";
				if (Litera == "Д") name = "DRN_";
				if (Litera == "В") name = "VDP_";
				// codeOrn indexes NamesOrnamet directly, so it must be 0 to 4; for example litera
				// "В", 2 lugs, code 1, pet 0 gives IXVADEX_COVER_VDP_IMG_WAVE_UHO_2_PETL_0.
				return BASENAME + name + NamesOrnamet[codeOrn] + "_UHO_" + Cnt.ToString() + "_PETL_" + pet.ToString();
			}
			/// <summary>
			/// Добавляет базу крышки в список объектов на добавление  
			/// </summary>
			public static void Add_cover_base()
			{
				#region Создание блока основания
				// The base body is built once and cached in bBody; later calls only clone the
				// cached reference.
				if (bBody == null)
				{
					Solid3d aO = acad_lib.CreateRing(rcnt1, rcnt2, hLuk, 0, 0);
					aO.BooleanOperation(plus3d, acad_lib.CreateRing(rcnt1,rcnt2, hLuk, 0, 0));
					aO.BooleanOperation(plus3d, acad_lib.CreateRing(rLuk, rmin, hLuk, 0, 0));
					Solid3d nLuk = new Solid3d();
					nLuk.CreateFrustum(hLuk, rLuk, rLuk, rLuk);
					// Shifts the disc down by three quarters of its height, so for hLuk 10 it
					// spans z from -7.5 to 2.5 under the rings.
					nLuk.TransformBy(Matrix3d.Displacement(new Vector3d(0, 0, -hLuk * 0.75)));
					aO.BooleanOperation(plus3d,nLuk);
					Entity[] elems = { aO };
					bBody = acad_lib.CREATE_BLOCK_ELEMENTS(elems, BLKNAME_BASE, p0, 1);
				}
				imgs.Add(bBody.Clone() as BlockReference);
				#endregion
			}
			/// <summary>
			/// Добавляет ушко крышки для выбранного количества штук
			/// </summary>
			/// <param name="uhi"> Количество ушек</param>
			/// <param name="pet">Номер пикета</param>
			private static void AddUho(int uhi, int pet)
			{

				for (int i = 0; i < uhi;i++) {
					BlockReference refigt = Ushko.Clone() as BlockReference;
					int j = i;
					// With two lugs the second gets j = 2, so the lugs sit at 0 and 180 degrees
					// instead of 0 and 90.
					if(uhi == 2 && i == 1)
						j = i+1;
					refigt.Rotation = j * Math.PI/2;
					imgs.Add(refigt);
					// Only for a single lug with pet 1 a second lug, stretched twice along X, is
					// added.
					if (uhi == 1 & pet == 1)
					{
						BlockReference refghj = Ushko.Clone() as BlockReference;
						refghj.ScaleFactors = new Scale3d(2, 1, 1);
						// This rotation is set on the first lug, not on the stretched copy, so the
						// first lug turns to 180 degrees and the copy keeps rotation 0.
						refigt.Rotation = Math.PI;
						imgs.Add(refghj);
					}
				}
			}
			/// <summary>
			/// Создает блок ушка
			/// </summary>
			/// <param name="h">Высота основной части</param>
			/// <param name="movZ">Смещение по оси Z</param>
			/// <returns>Блок модели ушка</returns>
			public static BlockReference CreateUshko(double h, double movZ = 0)
			{
				// While Ushko is still null a new block is built; once it is set, a clone is
				// returned and h and movZ are ignored.
				if (Ushko == null)
				{
					double[] dimensions1 = new double[]
					{
				-32.5, -333.75, 0,
				-32.5, -311.737813113013, 0.288598993975506,
				-41.7266491681601, -297.083972555231, 0.0694265399235082,
				41.7266491681603, -297.083972555231, 0.288598993975522,
				32.5, -311.737813113013, 0,
				32.5, -333.75, -0.414213562373095,
				16.25, -350, 0,
				-16.25, -350, -0.414213562373095
					};
					Polyline plUhoo = acad_lib.createfromArr(dimensions1);
					Line line = new Line(Point3d.Origin, new Point3d(0, 0, h));//линия которая определяет высоту тела ушка
					Solid3d uho = acad_lib.Sweep(line, plUhoo);//создаём тело ушка
					Extents3d t1 = plUhoo.GeometricExtents;
					Extents3d t2 = uho.GeometricExtents;
					// Moves the swept body so its XY minimum matches the profile's minimum, and
					// shifts it by movZ along Z.
					Vector3d vector = new Vector3d(
						t1.MinPoint.X - t2.MinPoint.X,
						  t1.MinPoint.Y - t2.MinPoint.Y,
						  movZ);
					uho.TransformBy(Matrix3d.Displacement(vector));//смещаем в нулевую позицию
					Entity[] elems = { uho };
					return acad_lib.CREATE_BLOCK_ELEMENTS(elems, BLKNAMEU, Point3d.Origin, 1);//создаём блок ушка из тела ушка
				}
				else
					return Ushko.Clone() as BlockReference;
			}





			#region ОРНАМЕНТЫ

			/// <summary>
			/// Создает кольцо указанного орнамента и помещает его в список орнаментов
			/// </summary>
			/// <param name="code">Код орнамента</param>
			public static void initImage(int code)
			{
				// Code 0 and negative codes create nothing; an ornament already stored under the
				// same name is not built again.
				if (code > 0)
				{
					var name = NamesOrnamet[code];
					var el = Ornams.Find(x => x.nameBlk == name);

					if (el == null)
						Ornams.Add(new OrnamentImage(CreateOrnanet(code), name));
				}
			}
			/// <summary>
			/// Создает кольцо указанного орнамента 
			/// </summary>
			/// <param name="code">Код орнамента</param>
			/// <returns>Массив объектов кольца орнамента</returns>
			public static Entity[] CreateOrnanet(int code)
			{
				if (code == 1)
				{
					Entity[] result = { create_cover_ornament_volna(600, h) }; 

					return result;
				}
				else
					if (code == 2)
					return create_cover_ornament_2(h, code).ToArray();
				else
					if (code == 3)
					return create_cover_ornament_sun(h, code).ToArray();
				else
					return null;
			}
			/// <summary>
			/// Добавление орнамента согласно выбранному в список построения
			/// </summary>
			/// <param name="code">Код орнамента в массиве</param>
			public static void AddOrnament_image(int code)
			{
				if (code == 0)
					return;
				//Добавляет базу крышки
				Add_cover_base();
				// All three ornaments are built on the first call, so their order in Ornams is
				// codes 1, 2, 3 and Ornams[code - 1] picks the right one.
				if (Ornams.Count == 0)
				{
					//Создаём изображения хранимых орнаментов
					for (int i = 1; i < 4; i++)
						initImage(i);
				}
				AddSelectOrnament(code);
			}

			public static void AddSelectOrnament(int code)
			{
				try
				{
					// Any failure here, such as a code above 3, is swallowed, and the cover is
					// then built without an ornament.
					var refOrnament = Ornams[code - 1];
					var set = new List<Entity>();
					// Stored elements are cloned each time so the cached templates are never
					// placed in a block directly.
					foreach (var item in refOrnament.elems)
						set.Add(item.Clone() as Entity);
					imgs.Add(acad_lib.CREATE_BLOCK_ELEMENTS(set.ToArray(), refOrnament.nameBlk, p0, 1));
				}
				catch { }
			}

			/// <summary>
			/// Создает тело орнамента волна 
			/// </summary>
			/// <param name="d5">Диаметр отверсти на крышке</param>
			/// <param name="h">Высота</param>
			/// <returns>Объект типа Solid3d</returns>
			public static Solid3d create_cover_ornament_volna(double d5, double h)
			{
				double d1;
				double r2 = 282.5;
				// создаем волну из полилиний и далее создаем тело
				d1 = 0;
				// Copies are placed one step dx = d5 / 11 apart; for d5 = 600, dx is about 54.5,
				// and x runs from -5dx to 6dx, giving 12 copies.
				double dx = d5 / 11;
				double x = -6 * dx;
				var CoverFragmentWave = create_cover_fragment_wave(h, ref d1);
				Solid3d SolidWawes = null;
				while (x < 6 * dx)
				{
					x = x + dx;
					Solid3d s3d = CoverFragmentWave.Clone() as Solid3d;
					s3d.TransformBy(Matrix3d.Displacement(new Vector3d(x, 0, 0)));
					if (SolidWawes == null)
					{
						SolidWawes = s3d;
					}
					else SolidWawes.BooleanOperation(plus3d, s3d);
				}
				// Adds copies of the row shifted by d1, -d1 and -2d1 in Y; each copy is taken from
				// the growing union, so the rows multiply.
				var iter = new double[] { d1, -d1, -2 * d1 };
				for (int i = 0; i < iter.Length; i++)
				{
					Solid3d s3d = SolidWawes.Clone() as Solid3d;
					s3d.TransformBy(Matrix3d.Displacement(new Vector3d(0, iter[i], 0)));
					SolidWawes.BooleanOperation(plus3d, s3d);
				}
				Extents3d t1 = SolidWawes.GeometricExtents;
				double r = Math.Max(
					t1.MaxPoint.X - t1.MinPoint.X,
					t1.MaxPoint.Y - t1.MinPoint.Y);

				// The ring from the pattern's larger extent down to r2 = 282.5 is cut away, which
				// trims the pattern to the cover circle.
				Solid3d ring = acad_lib.CreateRing(r, r2, h * 3, 0, 0);
				if (ring != null)
					SolidWawes.BooleanOperation(minus3d, ring);
				Solid3d frustum = new Solid3d();
				// The central disc of radius 100 is removed so the wave does not cover the middle.
				frustum.CreateFrustum(h * 3, 100, 100, 100);
				SolidWawes.BooleanOperation(minus3d, frustum);

				return SolidWawes;
			}
			/// <summary>
			/// Создает элемент волны в виде Solid3d для указанной высоты 
			/// <para>
			/// dy - Смещение по оси Y
			/// </para>
			/// </summary>
			/// <param name="h">Высота элемента волны(тела объекта)</param>
			/// <param name="dy">Смещение указанное в виде переменной таким образом если передавать переменную по ссылке в неё запишется смещение по оси Y</param>
			/// <returns>Объект типа Solid3d</returns>
			public static Solid3d create_cover_fragment_wave(double h, ref double dy)
			{
				double[] dimensions = new double[]
				{
		4.594046336676, 41.690544647969, -0.0987258730624113,
		0.846706639753506, 22.8970155622864, 0,
		-15.6230855142275, -16.7603530036961, 0.0987258730624104,
		-19.982235773914, -38.6222133686728, 0,
		-11.982235773914, -38.6222133686728, -0.0987258730624108,
		-8.23489607699048, -19.8286842829912, 0,
		8.23489607699048, 19.8286842829912, 0.0987258730624111,
		12.594046336676, 41.6905446479688, 0.0987258730624104,
		8.23489607698957, 63.5524050129453, 0,
		-8.2348960769915, 103.209773578928, -0.0987258730624108,
		-11.9822357739149, 122.003302664609, 0,
		-19.9822357739149, 122.003302664609, 0.0987258730624114,
		-15.6230855142285, 100.141442299633, 0,
		0.84670663975362, 60.4840737336501, -0.0987258730624111
				};
				Polyline spl = acad_lib.createfromArr(dimensions);
				Extents3d t1 = spl.GeometricExtents;
				// Returns the profile's Y height through dy; the wave uses it as the row spacing.
				dy = t1.MaxPoint.Y - t1.MinPoint.Y;

				Line line = new Line(p0, new Point3d(0, 0, h));
				Solid3d solidSpl = acad_lib.Sweep(line, spl);
				return solidSpl;
			}


			/// <summary>
			/// Создание элемента Орнамента(солнце)
			/// </summary>
			/// <param name="h">высота</param>
			/// <param name="code">Код орнамента</param>
			/// <returns>Группа лучей </returns>
			public static List<Entity> create_cover_ornament_sun(double h, int code)
			{
				double[] arrPhi1 = new double[]
				{
		100.000000000065,-2.50000000001342, 0.160364712215905,
		246.614477106764, 85.1088891142437, -0.558350751712895,
		269.498850762114, 82.729370855791, 0,
		284.459888966049, 71.5155140406355, 0.0575362563402092,
		247.735371235492, 156.195216267701,-0.221521892007893,
		245.463595901378, 103.970368951356, -0.163358643366814,
		100.000000000065, 2.49999999998658, 0,
		100.000000000065, -2.50000000001342, 0
				};

				Polyline pl = acad_lib.createfromArr(arrPhi1);

				Line line = new Line(Point3d.Origin, new Point3d(0, 0, h));
				Solid3d s3d = acad_lib.Sweep(line, pl);
				Extents3d t1 = pl.GeometricExtents;
				Extents3d t2 = s3d.GeometricExtents;
				double dx = t1.MinPoint.X - t2.MinPoint.X;
				double dy = t1.MinPoint.Y - t2.MinPoint.Y;
				s3d.TransformBy(Matrix3d.Displacement(new Vector3d(dx, dy, 0)));
				var ref_1 = acad_lib.CREATE_BLOCK_ELEMENTS(new Entity[] { s3d }, NamesOrnamet[code] + "_ELEM", Point3d.Origin, 1);
				// 22.5 degrees times 16 copies fills the full circle with rays.
				double pai8 = 22.5d * Math.PI / 180;
				List<Entity> oresuhi = new List<Entity>();
				for (int i = 0; i < 16; i++)
				{
					BlockReference refNew = ref_1.Clone() as BlockReference;
					refNew.Rotation = Convert.ToDouble(i) * pai8;
					oresuhi.Add(refNew);
				}
				return oresuhi;
			}
			/// <summary>
			/// Создается элемент орнамента(лепестков)
			/// </summary>
			/// <param name="h">Высота лепестка(тела)</param>
			/// <param name="code">Код орнамента</param>
			/// <returns>Список лепестков</returns>
			public static List<Entity> create_cover_ornament_2(double h, int code)
			{
				double[] arrPhi1 = new double[]
				{
		122.703445017924, 48.660708797498, 0,
		130.594654916108, 19.2103125242974, 0,
		98.9353383049363, 14.5533100853821, 0,
		92.9571553165543, 36.8641733314403, 0,
		122.703445017924, 48.660708797498, 0
				};
				double[] arrPhi2 = new double[]
				{
		182.821033552838, 46.9339098016326, 0,
		188.738947615324, 1.98288972275157, 0,
		141.803865404047, 1.48979016206829, 0,
		137.357601928529, 35.2625142424978, 0,
		182.821033552838, 46.933909801633, 0
				};
				double[] arrPhi3 = new double[]
				{
		233.686951221692, 32.2268597158136, 0,
		231.713047999912, 62.0873240873973, 0,
		218.492266148794, 88.9341964128792, 0,
		179.896209558978, 72.772599122321, 0,
		189.802604833553, 50.857454686541, 0,
		192.180987083731, 26.9251852402627, 0,
		233.686951221692, 32.2268597158136, 0
				};
				double[] arrPhi4 = new double[]
				{
		239.779120299706, 62.5401317551896, 0,
		241.80887663332, 31.834742547614, 0,
		247.795422083815, 1.65027450970189, 0,
		297.738947615324, 1.98288972275105, 0,
		288.106948618347, 75.1451857178074, 0,
		239.779120299706, 62.5401317551899, 0
				};
				Polyline[] pls = new Polyline[]
				{
		acad_lib.createfromArr(arrPhi1),
		acad_lib.createfromArr(arrPhi2),
		acad_lib.createfromArr(arrPhi3),
		acad_lib.createfromArr(arrPhi4)
				};

				// The line runs from z = 5 - h to z = 5, so the top of each petal stays at z = 5
				// whatever h is.
				Line line = new Line(new Point3d(0, 0, 5 - h), new Point3d(0, 0, 5));
				List<Entity> refs = new List<Entity>();

				for (int i = 0; i < 4; i++)
				{
					Solid3d s_3d = acad_lib.Sweep(line, pls[i]);
					Extents3d t1 = pls[i].GeometricExtents;
					Extents3d t2 = s_3d.GeometricExtents;
					double dx = t1.MinPoint.X - t2.MinPoint.X;
					double dy = t1.MinPoint.Y - t2.MinPoint.Y;
					s_3d.TransformBy(Matrix3d.Displacement(new Vector3d(dx, dy, 0)));
					refs.Add(s_3d);
				}
				var ref_1 = acad_lib.CREATE_BLOCK_ELEMENTS(refs.ToArray(), NamesOrnamet[code] + "_ELEM", Point3d.Origin, 1);
				// The step is 15 degrees (integer 360 / 24); because of floating error the loop
				// may give 24 or 25 copies.
				double pai = (360 / 24) * Math.PI / 180;
				List<Entity> oresuhi = new List<Entity>();
				for (double i = 0; i < 360 * Math.PI / 180; i += pai)
				{
					BlockReference refNew = ref_1.Clone() as BlockReference;
					refNew.Rotation = i;
					oresuhi.Add(refNew);
				}
				return oresuhi;
			}

			/// <summary>
			/// Создает базу крышки для решотки в виде блока
			/// </summary>
			/// <param name="Cnt">Количество ушек</param>
			/// <returns>Блок базы крышки решётки</returns>
			public static BlockReference create_cover_resh(int Cnt)
			{
				// w = 33 and lw = 16.5 are the grate ring width and bar and ring height.
				double w = 110*0.3;
				double lw = w/2;
				if (vds_resh == null)
				{
					double dp = (Math.PI / 6);
					var r1 = acad_lib.CreateRing(rcnt1, hLuk, lw, 0, 0);
					r1.BooleanOperation(plus3d, acad_lib.CreateRing(rcnt1, 104, lw + 3, 0, 0));
					Solid3d bx = new Solid3d();
					bx.CreateBox(600, lw, lw);
					var a1 = acad_lib.SelfCopyAsRotate(bx, dp);
					bx = acad_lib.SelfCopyAsRotate(a1, dp * 2);
					bx = acad_lib.SelfCopyAsRotate(a1, dp * 4);
					double r = rcnt1;
					for (int i = 0; i < 3; i++)
					{
						// Rings start at r + w and end at r + 2w, with the last one extended to
						// rLuk; for r = 100 that gives 133 to 166, 199 to 232, and 265 to 300.
						double rk = i==2? rLuk: r + 2 * w;
						r1.BooleanOperation(plus3d, acad_lib.CreateRing(r + w, rk, lw, 0, 0));
						r = rk;
					}
					r1.BooleanOperation(plus3d, bx);
					Entity[] elems = { r1 };
					vds_resh = acad_lib.CREATE_BLOCK_ELEMENTS(elems, BLKNAME_RH, p0, 1);
				}

				BlockReference Rus_Letter = Rus__D.Clone() as BlockReference;
			// Lifts the letter by lw / 2 so it sits on the grate.
			Rus_Letter.Position = new Point3d(0, 0, lw/2);
				imgs.Add(Rus_Letter);


				return vds_resh.Clone() as BlockReference;
			}
			#endregion

			static string BASENAME = "IXVADEX_COVER_";
			static string BASENAME_LIT = BASENAME + "LITERA_";
			static string BASENAME_IMG = "IMG_";
			static string BLKNAMEU = BASENAME + "USHKO_";
			static string BLKNAME_BASE = BASENAME + "BASE_ELEM_";
			static string BLKNAME_RH = BASENAME + "RESH_DK_";
			static string[] NamesOrnamet = new string[]
			{
				BASENAME_IMG + "RESH",
				BASENAME_IMG + "WAVE",
				BASENAME_IMG + "RND2",
				BASENAME_IMG + "_SAN",
				BASENAME_IMG + "SMLT"
			};
			static List<OrnamentImage> Ornams = new List<OrnamentImage>();
			static Point3d p0 = Point3d.Origin;
			static BlockReference bBody = null;
			static BlockReference Rus__D = cyteria_alphavit.ToBlkRef(cyteria_alphavit.Text3d("Д", 5), BASENAME_LIT + "__D");
			static BlockReference Rus__V = cyteria_alphavit.ToBlkRef(cyteria_alphavit.Text3d("В", 5), BASENAME_LIT + "__V");
			static BlockReference Rus_TS = cyteria_alphavit.ToBlkRef(cyteria_alphavit.Text3d("ТС", 5), BASENAME_LIT + "_TS");
			static BlockReference RusGTS = cyteria_alphavit.ToBlkRef(cyteria_alphavit.Text3d("ГТС", 5), BASENAME_LIT + "GTS");
			static BlockReference Rus__K = cyteria_alphavit.ToBlkRef(cyteria_alphavit.Text3d("К", 5), BASENAME_LIT + "__K");
			/// <summary>
			/// Static fields start in text order, so Ushko is created after the names it uses; the
			/// lug is 10 high and moved down by 5.
			/// </summary>
			static BlockReference Ushko = CreateUshko(10, -5);
			static List<Entity> imgs = new List<Entity>();
		}
		#endregion
	}
}
