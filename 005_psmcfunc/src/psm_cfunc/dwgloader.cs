using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.ApplicationServices;
using System.IO;

namespace psm_cfunc
{
        public static class dwgloader
    {

        //чтение dwg
        /// <summary>
        /// Открыть чертеж dwg
        /// </summary>
        /// <param name="dwgFileMame">Имя файла</param>
        public static Database OpenDwgDatabase(string dwgFileMame)
        {
            // The database is created without a document; it is disposed here only on failure,
            // otherwise the caller owns it.
            Database OpenDb = new Database(false, true);
            try
            {
                OpenDb.ReadDwgFile(dwgFileMame, FileShare.ReadWrite, false, null);
                return OpenDb;
            }
            catch
            {
                OpenDb.Dispose();
                return null;
            }
        }
        /// <summary>
        /// Получить список всех интупов
        /// </summary>
        /// <param name="openDb">База</param>
        /// <returns>Список примитивов</returns>
        public static List<Entity> GetAllEnt(Database openDb,ref Extents2d ext)
        {
            double minX = double.MaxValue;
            double minY = double.MaxValue;
            double maxX = double.MinValue;
            double maxY = double.MinValue;
            List<Entity> entities = null;
            if (openDb != null)
            {
                // Start a transaction
                using (Transaction acTrans = openDb.TransactionManager.StartTransaction())
                {

                    // Open the Block table for read
                    BlockTable acBlkTbl;

                    acBlkTbl = acTrans.GetObject(openDb.BlockTableId,
                                    OpenMode.ForRead) as BlockTable;

                    // Open the Block table record Model space 
                    // for write
                    BlockTableRecord acBlkTblRec;

                    acBlkTblRec = acTrans.GetObject(acBlkTbl[BlockTableRecord.ModelSpace],
                                    OpenMode.ForWrite) as BlockTableRecord;

                    BlockTableRecordEnumerator itor = acBlkTblRec.GetEnumerator();
                    itor.Reset();
                    while (itor.MoveNext())
                    {
                        // Every entity is opened for read; only its extents are read, and a copy
                        // is listed, since the entity closes with the transaction.
                        DBObject acEnt = acTrans.GetObject(itor.Current, OpenMode.ForRead) as DBObject;
                        {
                            if (acEnt is Entity)
                            {
                                Entity ent = acEnt as Entity;
                                if (entities == null) entities = new List<Entity>();
                                // GeometricExtents can throw for entities that have no extents;
                                // such entities do not change the extents.
                                entities.Add((Entity)ent.Clone());
                                Extents3d r;
                                try { r = ent.GeometricExtents; }
                                catch { continue; }
                                minX = Math.Min(r.MinPoint.X, minX);
                                minY = Math.Min(r.MinPoint.Y, minY);
                                maxX = Math.Max(r.MaxPoint.X, maxX);
                                maxY = Math.Max(r.MaxPoint.Y, maxY);
                            }
                        }

                    }
                    acTrans.Commit();
                }
            }
             ext = new Extents2d(new Point2d(minX, minY), new Point2d(maxX, maxY));
            return entities;
        }

        /// <summary>
        /// Перемещение примитива по XY
        /// </summary>
        /// <param name="ent">Текущий примитив</param>
        /// <param name="distxy">На сколько переносить</param>
        public static void acadnet_Primitive_move_3D_byEnt(ref  Entity ent, Point3d distxy)
        {
            try
            {
                Vector3d vec = new Vector3d(distxy.X, distxy.Y, distxy.Z);
                Matrix3d mat = Matrix3d.Displacement(vec);
                ent.TransformBy(mat);
            }
            catch { }
        }
        /// <summary>
        /// Создать блок по имени
        /// </summary>
        /// <param name="bName">Имя независимого блока</param>
        /// <returns>возвращает ложь если что то пошло не так</returns>
        public static bool acadnet_Blocks_AddByName(string bName)
        {
                        Document acDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            if (acDoc == null) return false;
            Database db = acDoc.Database;
            // The document lock is needed to change the active drawing.
            using (acDoc.LockDocument())
            {
                // Start a transaction
                using (Transaction acTrans = db.TransactionManager.StartTransaction())
                {
                    BlockTableRecord sample = new BlockTableRecord();
                    sample.Name = bName;
                    // Open the Block table for read
                    BlockTable acBlkTbl;

                    acBlkTbl = acTrans.GetObject(db.BlockTableId,
                                    OpenMode.ForRead) as BlockTable;
                    // Check to see if the block already exists or not
                    if (!acBlkTbl.Has(bName))
                    {
                        acBlkTbl.UpgradeOpen();
                        acBlkTbl.Add(sample);
                        acTrans.AddNewlyCreatedDBObject(sample, true);
                        acTrans.Commit();
                        return true;
                    }
                    acTrans.Commit();
                }
                return false;
            }


        }

        //Создать по имени
        /// <summary>
        /// Проверка существует ли блок в чертеже
        /// </summary>
        /// <param name="bName">Имя</param>
        /// <param name="retCode">0 - тперь оно сущ., -1 - не сущ.</param>
        /// <param name="db">база</param>
        /// <returns>True - проверка прошла</returns>
        public static bool acadnet_blocks_GetByName(string bName, ref int retCode, Database db)
        {
            Boolean notadded = false;
            using (Transaction t = db.TransactionManager.StartTransaction())
            {
                BlockTable qt = t.GetObject(db.BlockTableId, OpenMode.ForRead) as BlockTable;
                if (qt.Has(bName))
                {
                    retCode = 0;
                }
                else
                {
                    notadded = acadnet_Blocks_AddByName(bName);

                    retCode = -1;
                }
                t.Commit();
                return notadded;
            }
        }

        /// <summary>
        /// Создать блок по имени
        /// </summary>
        /// <param name="bName">Имя независимого блока</param>
        /// <returns>Код результата</returns>
        public static BlockReference acadnet_Create_BlockReference(string bName)
        {
            try
            {
                // Create the block reference.
                BlockReference acBlkRef = new BlockReference(new Point3d(0, 0, 0),
                                                                    new ObjectId());
                return acBlkRef;
                
            }
            catch { return null; }
        }
       /// <summary>
       /// Clones are centred on the block's origin by the extents and added to the block, which is made
       /// in the active document; a block of that name already there is left as it is.
       /// </summary>
       public static  void Create_block_From_Ents(List<Entity> lst, Extents2d ext2d,string BlkName )
        {
            if (lst.Count == 0) return;
            if (!acadnet_Blocks_AddByName(BlkName)) return;
            Document acDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Database db = acDoc.Database;
            Point2d cente = new Point2d(ext2d.MinPoint.X + (ext2d.MaxPoint.X - ext2d.MinPoint.X) / 2, ext2d.MinPoint.Y + (ext2d.MaxPoint.Y - ext2d.MinPoint.Y) / 2);
            using (acDoc.LockDocument())
            using (Transaction acTrans = db.TransactionManager.StartTransaction())
            {
                BlockTable acBlkTbl = acTrans.GetObject(db.BlockTableId, OpenMode.ForRead) as BlockTable;
                BlockTableRecord acBlkRec = acTrans.GetObject(acBlkTbl[BlkName], OpenMode.ForWrite) as BlockTableRecord;
                foreach (Entity ent in lst)
                {
                    Entity ent0 = (Entity)ent.Clone();
                    acadnet_Primitive_move_3D_byEnt(ref ent0, new Point3d(-cente.X, -cente.Y, 0));
                    acBlkRec.AppendEntity(ent0);
                    acTrans.AddNewlyCreatedDBObject(ent0, true);
                }
                acTrans.Commit();
            }
        }
    }
}
