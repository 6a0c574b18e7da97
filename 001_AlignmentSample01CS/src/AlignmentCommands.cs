/*
 * Three Civil 3D commands work with alignments in the working drawing. CrAlign turns a picked
 * polyline into an alignment. AlignEntityProp prints the type and length of each sub-entity of a
 * picked alignment. CreateAlignmentByLayout builds an alignment from lines, curves and a spiral
 * placed at fixed coordinates. Each command starts its own transaction on the working database and
 * disposes it in a finally block, so changes are kept only when Commit is reached.
 */
using System;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.Land.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace AlignmentSample01_CS
{
    public class AlignmentCommands
    {

        [CommandMethod("CrAlign")]
        public void CreateAllignment()
        {
            Editor ed = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor;
            PromptEntityOptions peo = new PromptEntityOptions("Select a Polyline");
            PromptEntityResult per = ed.GetEntity(peo);
            // Cancelling or picking nothing leaves Status not OK, so only a message is written and
            // nothing is created; the prompt accepts any entity type, so the pick is not checked
            // to be a polyline.
            if (per.Status != PromptStatus.OK)
            {
                ed.WriteMessage("Exiting, Try Again");
            }
            else
            {
                ObjectId plineid = ObjectId.Null;
                plineid = per.ObjectId; // this will the Polyline ID. 

                CivilDocument cdoc = CivilApplication.ActiveDocument;
                // Alignment.Create runs inside this transaction, so if it throws, the Dispose in
                // finally without a Commit rolls back both the new alignment and the polyline's
                // erasure.
                Transaction tr = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction();
                try
                {
                    ObjectId alignmentId = ObjectId.Null;
                    PolylineOptions plineOption = new PolylineOptions();

                    // Curves are inserted where straight polyline segments meet, and the source
                    // polyline is removed once it has been converted.
                    plineOption.AddCurvesBetweenTangents = true;
                    plineOption.EraseExistingEntities = true;
                    // The name, site, layer "0", style and label set passed to Create are fixed
                    // strings, so every run asks for the same names.
                    plineOption.PlineId = plineid;
                    // Create the alignment
                    alignmentId = Alignment.Create(cdoc, plineOption, "Test_Alignment", "Site 1", "0", "Design Style", "All Labels");


                    // Without this Commit, the Dispose in finally would discard the alignment.
                    tr.Commit();
                }
                catch (Autodesk.AutoCAD.Runtime.Exception ex)
                {
                    // Only AutoCAD runtime exceptions reach this handler; the uncommitted
                    // transaction is then rolled back by Dispose.
                    ed.WriteMessage(ex.Message);
                }
                finally { if (tr != null) tr.Dispose(); }
            }
        }

        [CommandMethod("AlignEntityProp")]
        //Report the information about the entities in Alignment command
        public void AlignEntityProp()
        {
            // The transaction starts before the prompt, so the early returns below still pass
            // through the finally Dispose; this command only reads and never commits.
            Transaction tr = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction();
            CivilDocument cdoc = CivilApplication.ActiveDocument;

            Editor ed = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor;
            try
            {
                PromptEntityOptions peo = new PromptEntityOptions("Select an alignment:");
                PromptEntityResult per = ed.GetEntity(peo);
                if (per.Status != PromptStatus.OK)
                {
                    ed.WriteMessage("Existing, Try again");
                    return;
                }

                //we can get ID by select entity , or just give a direct id
                ObjectId align_ID = per.ObjectId;

                //Get clicked Alignment object
                Alignment align_selcted = tr.GetObject(align_ID, OpenMode.ForRead) as Alignment;
                // The as cast yields null when the picked entity is not an Alignment, such as a
                // plain polyline, so the command stops there.
                if (align_selcted == null)
                {
                    ed.WriteMessage("Existing, Try again");
                    return;
                }
                // The counter advances before the switch, so the reported number is the 1-based
                // position in enumeration order, e.g. "Entity NO.:3" for the third entity.
                int NoEntity = 0;


                foreach (AlignmentEntity entOfAlign in align_selcted.Entities)
                {
                    NoEntity += 1;
                    // EntityType picks the concrete subtype to cast to; any other type hits
                    // default and prints nothing, but its number is still used, leaving a gap in
                    // the sequence.
                    switch (entOfAlign.EntityType)
                    {
                        case AlignmentEntityType.Arc:

                            AlignmentArc arc_Input = entOfAlign as AlignmentArc;
                            ed.WriteMessage("Entity NO.:" + NoEntity + " this is a ARC. length= " + arc_Input.Length);
                            break;
                        case AlignmentEntityType.Line:

                            AlignmentLine line_Input = entOfAlign as AlignmentLine;
                            ed.WriteMessage("Entity NO.:" + NoEntity + " this is a LINE. length= " + line_Input.Length);
                            break;
                        case AlignmentEntityType.Spiral:

                            AlignmentSpiral spiral_Input = entOfAlign as AlignmentSpiral;
                            ed.WriteMessage("Entity NO.:" + NoEntity + " this is a Spiral. length= " + spiral_Input.Length);
                            break;
                        default:
                            break;
                    }

                }



            }
            catch (Autodesk.AutoCAD.Runtime.Exception ex)
            {
                ed.WriteMessage(ex.Message);
            }
            finally { if (tr != null) tr.Dispose(); }

        }


        [CommandMethod("CreateAlignmentByLayout")]
        public void CreateAlignmentByLayout()
        {
            // The transaction is opened before Create, so the new alignment and every entity added
            // below are kept or discarded together.
            Transaction tr = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction();
            CivilDocument civDoc = CivilApplication.ActiveDocument;
            Editor ed = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor;
            try
            {
                ObjectId alignId = ObjectId.Null;
                // This overload creates an alignment with no entities; it is opened ForWrite next
                // so that entities can be added.
                alignId = Alignment.Create(civDoc, "Alignment_ByLayout", "Site 1", "0", "Design Style", "All Labels");

                Alignment selectedAlign = tr.GetObject(alignId, OpenMode.ForWrite) as Alignment;


                //Create first Line
                Point3d ptS_Line1 = new Point3d(1649.0112, 1373.0668, 0);
                Point3d ptE_Line1 = new Point3d(1662.3295, 1370.5427, 0);
                // Both end points of a fixed line are pinned. line01 and line02 are then joined by
                // a free arc of radius 14.405 that refers to them by EntityId, so its position
                // follows from the two lines.
                AlignmentLine line01 = selectedAlign.Entities.AddFixedLine(ptS_Line1, ptE_Line1);

                //Create secend Line
                Point3d ptS_Line2 = new Point3d(1673.2168, 1361.2231, 0);
                Point3d ptE_Line2 = new Point3d(1686.6663, 1323.4611, 0);
                AlignmentLine line02 = selectedAlign.Entities.AddFixedLine(ptS_Line2, ptE_Line2);

                // Create the connecting arc, we now know it's radius=14.405
                AlignmentArc arc01 = selectedAlign.Entities.AddFreeCurve(line01.EntityId, line02.EntityId, 14.405, CurveParamType.Radius, false, CurveType.FreeCurve);

                //Incoming curve for the spiral
                Point3d pt011 = new Point3d(1694.4137, 1308.6496, 0);
                // The floating arc hangs off line02 and passes through pt011, which is also used
                // as the spiral's start point.
                AlignmentArc arc03 = selectedAlign.Entities.AddFloatingCurve(line02.EntityId, pt011, 60, false, CurveType.FreeCurve);

                // Create the connecting spiral
                Point3d pt02 = new Point3d(1710, 1290, 0.00);
                // The spiral begins at pt011 on arc03 and ends at pt02; OutCurve makes it leave
                // arc03, and Clothoid sets its form.
                selectedAlign.Entities.AddFixedSpiral(arc03.EntityId, pt011, pt02, 50, 30, SpiralCurveType.OutCurve, false, Autodesk.Civil.SpiralType.Clothoid);

                tr.Commit();
            }
            catch (System.Exception ex)
            {
                // Any System.Exception is caught here, and the transaction is aborted before
                // Dispose, so the alignment and any entities already added are discarded.
                if (tr != null) tr.Abort(); //Abort The Transaction
                ed.WriteMessage(ex.Message);
            }
            finally { if (tr != null) tr.Dispose(); }
        }

    }
}
