/*
 * Draws a borehole column into the AutoCAD drawing from a list of layers, a wellhead level and a
 * well number. The constructor sets only the wellhead level and an empty layer list, so callers
 * fill gsl and num before calling CreateImage. CreateImage sorts the layers, then walks them with
 * a single running Y cursor that starts at the given wellhead Y and drops by each layer's drawn
 * height and spacing. The cursor's final value places the bottom line, the side lines and the
 * bottom label. Entities go to acad_Func helpers as soon as each group is built, not in one batch
 * at the end.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using obmevel_dc;
using obmevel_knl;
using psm_knl;
using System;
using System.Collections.Generic;

namespace milevo
{
    /// <summary>
    /// Holds one borehole (its layers, number and wellhead level) and renders it as a drawing
    /// column.
    /// </summary>
    public class GEO_SKV
    {
        /// <summary>
        /// слои скважины
        /// </summary>
        public List<GEO_SLOY> gsl;
        /// <summary>
        /// номер скважины
        /// </summary>
        public int num;
        /// <summary>
        /// уровень устья
        /// </summary>
        public double usuie;

       /// <summary>
       /// The layer list starts empty, so CreateImage with no layers draws only the wellhead,
       /// bottom and outline, all at the wellhead Y.
       /// </summary>
       public GEO_SKV( double u )
        {
            usuie=u;
            
            gsl=new List<GEO_SLOY>();
        }

        /// <summary>
        /// построение скважины
        /// </summary>
       public void CreateImage( double w , double my , double ustie,  double posX)
       {
           // Reorders gsl in place over its whole index range before drawing, so callers see the
           // new order after this call; with an empty list the range passed is 0 to -1.
           psm_knl.acad_Func.SortSloyY(ref gsl, 0, gsl.Count - 1);

           // линия устья
           List<Entity> bre = new List<Entity>();

           // posf is the running Y cursor: it starts at ustie and each layer moves it down, and
           // every later position in the method comes from its final value.
           double posf = ustie;

           DBText  kprim= new DBText();
           kprim.Position = new Point3d(posX,ustie,0);
           kprim.TextString = "уст."+usuie.ToString();
           kprim.ColorIndex=5;
           kprim.Height=2;
           bre.Add(kprim);
           // The wellhead text is added to the drawing immediately, before any layer is processed.
           acad_Func.add_Ents(bre, false);

           string name = string.Empty;

           // After the loop, name still holds the last layer's name, which is reused for the
           // number's Y and for the name label.
           foreach (GEO_SLOY gs in gsl)
           {
               double glub = gs.glub;
               double ugle = gs.ugol;
               name = gs.name;


               Polyline pol;
               Point2d pt2;

               Point2d pt3;
               Point2d pt4;
               // An angle of exactly zero takes the vertical branch and any other value takes the
               // inclined one. For glub 5 and posf 100: pt2.Y is 99.7, pt3.Y is 95.3 and posf
               // becomes 94.7, leaving 0.3 gaps between neighbouring layers.
               if (ugle == 0)
               {
                   
                   // In this branch pt2, pt3 and pt4 are computed, but the polyline built below
                   // receives only the two leader vertices.
                   pt2 = new Point2d(posX-(w/2) , posf-0.3);
                   // формируется полилиния - столбик пласта

                   pt3 = new Point2d(posX-(w / 2), posf - glub + 0.3);
                  

                   pt4 = new Point2d(posX+(w / 2), posf - glub +0.3);
                   pol = new Polyline(4);
                   posf = posf - glub - 0.3;


               }

               else
               //  перпендикулярно отсекает лучь , выпускаемый из точки Точку обозначим pt1
               {
                   // pol_2_1 is the layer thickness scaled by the angle's sine, and pt1 is shifted
                   // left of posX by half of glub·Cos(ugle).
                   double pol_2_1 =(glub * ndop.Sin(ugle)) ;
                   Point2d pt1 = new Point2d(posX - (glub * ndop.Cos(ugle) / 2), posf);

                   // формируется полилиния - столбик пласта


                   pol = new Polyline(4);
                   pt2 = new Point2d(pt1.X , pt1.Y - 0.3);
                   pt3 = new Point2d((pt1.X - (pol_2_1 * ndop.Sin(ugle))), pt1.Y - pol_2_1 * ndop.Cos(ugle)+0.3);
                   pt4 = new Point2d((pt1.X + (pol_2_1 * ndop.Sin(ugle))), pt1.Y - pol_2_1 * ndop.Cos(ugle)-0.3);

                    // The cursor drops by glub·Cos(ugle) plus the 0.3 spacing.
                    posf = (posf - glub * ndop.Cos(ugle)-0.3);
               }

               // полилиния мощности


               List<Entity> bre1 = new List<Entity>();
               
               // Label positions use posf after it has already been lowered for this layer, so
               // glub/2 above it falls inside the layer for the vertical case.
               if (ugle == 0)
               {
                   DBText kprim1 = new DBText();
                   kprim1.Position = new Point3d(posX + (w / 2) , posf + (glub / 2),0);

                   kprim1.TextString = "→ " + name;
                   kprim1.ColorIndex = 1;
                   kprim1.Height = 0.2;
                   bre1.Add(kprim1);

                  

                   // Two vertices with start and end width 0.2 make a thick horizontal leader from
                   // the column centre to its right edge at mid-layer height.
                   pol.AddVertexAt(0, new Point2d(posX+(w /2), posf + (glub / 2)), 0, 0.2, 0.2);
                   pol.AddVertexAt(1, new Point2d(posX + w , posf + (glub / 2)), 0, 0.2, 0.2);
                   
                   


               }
               else
               {
                   DBText kprim1 = new DBText();
                   double x1 = (posX + w / 2 - (certez.Cos(ugle) * glub / 2));
                   double y1 = posf + (glub / 2) * Math.Sin(ugle);

                   kprim1.Position = new Point3d(x1 + (Math.Cos(ugle) / 4), y1 + (Math.Sin(ugle) / 4), 0);

                   kprim1.TextString = "→ " + name;
                   kprim1.ColorIndex = 1;
                   kprim1.Height = 0.2;
                   bre1.Add(kprim1);

                   double x2 = (posX + w-0.1 - (certez.Cos(ugle) * glub / 2));
                   double y2 = posf + (glub / 2) * Math.Sin(ugle);



                   // Each vertex is inserted at index 0, so the final order is the reverse of
                   // insertion: (x2,y2), (x1,y1), pt4, pt3, pt2.
                   pol.AddVertexAt(0, pt2, 0, 0.2, 0.2);
                   pol.AddVertexAt(0, pt3, 0, 0.2, 0.2);
                   pol.AddVertexAt(0, pt4, 0, 0.2, 0.2);
                   pol.AddVertexAt(0, new Point2d(x1, y1), 0, 0.2, 0.2);
                   pol.AddVertexAt(0, new Point2d(x2, y2), 0, 0.2, 0.2);
                   


               }
               acad_Func.add_Ents(bre1);
                acad_Func.add_Ents(pol);

               Line lnm;
               // зеркальная мощность
               if (my > 0)
               {
                   // With a positive my, the cursor drops by my again and a vertical thickness
                   // mark is drawn 8·my to the right of the column centre, labelled "m-" plus my
                   // and the layer name.
                   posf = posf - my;
                   psm_knl.acad_Func.Line_Ents_ugol(new Point3d(posX+(w/2) + 8 * my, posf + (glub / 2), 0), new Point3d(posX + (w / 2) + 8 * my,posf, 0), out lnm);

                   
                   psm_knl.acad_Func.Add_Text_Ent_RGSMLN(new Point3d(posX+(w / 2) +0.3 + 8 * my, posf + (glub / 4), 0), 0.2, "m-"+my.ToString());
                   DBText dFI3 = new DBText();
                   dFI3.Position = new Point3d(posX + (w / 2) + 8 * my, posf + (glub / 2) + 0.2, 0);

                   
                   string name3 =   name ;
                   dFI3.TextString = "→ "+name3 ;
                   dFI3.ColorIndex = 1;
                   dFI3.Height = 0.2;
                   acad_Func.add_Ents( dFI3);


               }
               else
               {
                   // Without my, the cursor is lowered a second time by glub·Cos(ugle), on top of
                   // the drop made when the layer's points were computed.
                   posf = posf - glub * ndop.Cos(ugle);

               }
          }
           // линия забоя

           List<Entity> bre2 = new List<Entity>();
           // The bottom line spans the full column width, 0.2 below the final cursor.
           psm_knl.acad_Func.Line_Ents_ugol(new Point3d(posX, posf-0.2, 0), new Point3d(posX + w, posf - 0.2, 0), out Line lne);
          
           // отметка забоя
            DBText kprim2 = new DBText();
            kprim2.Position = new Point3d(posX, posf, 0);
            // The bottom mark is my − usuie + posf; for example, my 0, usuie 120 and posf 60 give
            // "заб--60m".
            kprim2.TextString = "заб-"+ (my - usuie + posf).ToString() + "m";
            kprim2.ColorIndex=5;
            kprim2.Height=2;
            bre2.Add(kprim2);
            acad_Func.add_Ents(bre2);
            // две вертикальные в местах выхода имени скважины
            double yvisve = string.IsNullOrEmpty(name) ? ustie : ustie - psm_knl.acad_Func.Returny_absolut(name.Remove(0, 1).ToDouble());
            psm_knl.acad_Func.Line_Ents_ugol(new Point3d(posX, ustie , 0), new Point3d(posX , posf , 0), out Line lnef);
            psm_knl.acad_Func.Line_Ents(new Point3d(posX + w , ustie, 0), new Point3d(posX + w , posf, 0), 131);
            Autodesk.AutoCAD.DatabaseServices.DBText index = new Autodesk.AutoCAD.DatabaseServices.DBText();
            index.Position = new Point3d(posX - psm_knl.acad_Func.psm_HeightTEXT - 2, yvisve, 0);
            index.TextString = num.ToString();
            index.Height = psm_knl.acad_Func.psm_HeightTEXT - 1.3;
            List<Entity> bre3 = new List<Entity>();
            bre3.Add(index);
            // добавляем в рисунок
            psm_knl.acad_Func.Add_Line_Ents(bre3);

           // Имя скважины
            DBText indexletter = new DBText();
            // The name is placed above the wellhead by 5% of the drawn column height; ustie 100
            // and posf 60 give Y 102.
            indexletter.Position = new Point3d(posX - psm_knl.acad_Func.psm_HeightTEXT*2, ustie + (ustie - posf) * 5 / 100, 0);
            indexletter.TextString = name;
            indexletter.Height = psm_knl.acad_Func.psm_HeightTEXT - 1.3;
            List<Entity> bre4 = new List<Entity>();
            bre4.Add(indexletter);
            // добавляем в рисунок
            psm_knl.acad_Func.Add_Line_Ents(bre4);

            DBText indexl = new DBText();
            indexl.Position = new Point3d(posX - 5, posf - 4, 0);
            // The vertical wellhead label uses the same my − usuie offset as the bottom label but
            // adds ustie instead of posf, and the text is rotated a quarter turn.
            indexl.TextString = "устье скв." + (my - usuie + ustie).ToString() + "m";
            indexl.Height = 2;
            indexl.Rotation = Math.PI / 2;
            indexl.ColorIndex = 5;
            List<Entity> bre6 = new List<Entity>();
            bre6.Add(indexl);
            psm_knl.acad_Func.add_Ents(bre6);

            List<Autodesk.AutoCAD.DatabaseServices.Entity> ents = new List<Entity>();
            // круг , кольцевой реф
           
                    double x = posX + (w / 2);
           
           // The well symbol is centred on the column axis at the wellhead Y: a circle of radius
           // 0.625 with three rays of that length drawn below.
           Autodesk.AutoCAD.DatabaseServices.Circle cir = new Circle(new Point3d(x,ustie,0),new Vector3d(0,0,1),5.0/8);
            cir.Radius = 5.0 / 8;
            cir.ColorIndex = 221;
            Spline spl = new Spline(psm_knl.acad_Func.ptKrug(cir.Center, 5.0), 2, 0.0);
            spl.ColorIndex = 221;
            ents.Add(spl);
            ents.Add(cir);
            // The three rays point down, right and left from the circle centre, each 0.625 long,
            // in colour 221.
            ents.Add(psm_knl.acad_Func.Line_Ents(cir.Center, new Point3d(cir.Center.X, cir.Center.Y - 0.625, 0.0), 221));
            ents.Add(psm_knl.acad_Func.Line_Ents(cir.Center, new Point3d(cir.Center.X + 0.625, cir.Center.Y, 0.0), 221));
            ents.Add(psm_knl.acad_Func.Line_Ents(cir.Center, new Point3d(cir.Center.X - 0.625, cir.Center.Y, 0.0), 221));

            // A second circle of radius 0.0625 marks the centre, with a spline from ptKrug around
            // it.
            Autodesk.AutoCAD.DatabaseServices.Circle circle = new Circle(new Point3d(cir.Center.X, ustie, 0),new Vector3d(0,0,1),0.5 / 8);
            circle.Radius = 0.5 / 8;
            circle.ColorIndex = 159;
            ents.Add(new Spline(psm_knl.acad_Func.ptKrug(circle.Center, circle.Radius), 2, 0.0));
            ents[0].ColorIndex = 159;
            ents.Add(circle);
            psm_knl.acad_Func.add_Ents(ents);
            // пишем под знаком, что это опорная или другая скважина
            string  s = "● совм.";
          

            Autodesk.AutoCAD.DatabaseServices.DBText in1 =
            new Autodesk.AutoCAD.DatabaseServices.DBText();
            // The caption sits 2.2 left of the symbol centre and 5 below the wellhead.
            in1.Position = new Point3d(x - 2.2, ustie - 5 , 0);
            in1.TextString = s;
            in1.ColorIndex = 1;
            in1.Height = 1.2;
            List<Entity> bre5 = new List<Entity>();
            bre5.Add(in1);
            // добавляем в рисунок
            psm_knl.acad_Func.Add_Line_Ents(bre5);
        }
    }
}
