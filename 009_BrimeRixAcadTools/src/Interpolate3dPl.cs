using System;
using System.Collections.Generic;
using System.Linq;
using Mitero.Translations;

using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;

using BrimeRix.ACADLib;

using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.ApplicationServices.Core;

namespace BrimeRix.Acad.Tools
{
	///<summary>Class which contatins commands used for interpolating elevation to the elevations of 3Dpolyline.</summary>
	public class Interpolate3dPl
	{
		private Polyline3d _lomljenka;
		/// <summary>
		/// Matching tolerance of 1e-5 drawing units, used for every point and vertex comparison.
		/// </summary>
		private double _toleranca = Math.Pow(10, -5);

		#region Business
		///<summary>Method used for interpolating elevation to the elevations of selected 3Dpolyline.</summary>
		public void RunBusiness()
		{
			var acDocument = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
			var acDataBase = acDocument.Database;
			var acEditor = acDocument.Editor;

			using (var tr = acDataBase.TransactionManager.StartTransaction())
			{
				bool extrapolate = false;

				#region select polyline

				// A single preselected object is used when it is a 3D polyline; otherwise the user
				// is prompted.
				PromptSelectionResult selResult = acEditor.SelectImplied();
				if (selResult.Status == PromptStatus.OK && selResult.Value.GetObjectIds().Length == 1)
				{
					var polyline = tr.GetObject(selResult.Value.GetObjectIds()[0], OpenMode.ForWrite);
					_lomljenka = polyline as Polyline3d;


				}

				if (_lomljenka == null)
				{
					var prEntityOption = new PromptEntityOptions("\nSelect a 3d polyline".Translate());
					prEntityOption.SetRejectMessage("\nObject's type is not 3dpolyline".Translate());
					prEntityOption.AddAllowedClass(typeof(Polyline3d), true);
					prEntityOption.AllowNone = true;

					var prEntityResult = acEditor.GetEntity(prEntityOption);

					if (prEntityResult.Status != PromptStatus.OK)
					{
						return;
					}

					var polyline = tr.GetObject(prEntityResult.ObjectId, OpenMode.ForWrite);
					_lomljenka = polyline as Polyline3d;
				}
				#endregion

				// Spline or curve-fit polylines are straightened so vertex positions are editable;
				// the type is restored after editing.
				Poly3dType t = _lomljenka.PolyType;
				if (t != Poly3dType.SimplePoly3d)
				{
					_lomljenka.Straighten();
				}

				#region Processing

				object osmode = Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("osmode");
				// An even OSMODE means endpoint snap is off, so bit 1 is added to let picks land
				// exactly on vertices.
				if (Convert.ToInt32(osmode.ToString()) % 2 == 0)
				{
					Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("osmode", Convert.ToInt32(osmode.ToString()) + 1);
				}
				var tocke = VnesiTockeInVisine(_lomljenka, acDocument, out extrapolate, tr);

				// The original OSMODE is restored on both cancel and success.
				if (tocke == null)
				{
					Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("osmode", Convert.ToInt32(osmode.ToString()));
					return;
				}
				Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("osmode", Convert.ToInt32(osmode.ToString()));

				// Interpolation runs on copies of vertex positions; the polyline is written only
				// afterwards.
				var popravljeniVertexi = Poracunaj(tocke, _lomljenka, tr, extrapolate);
				ChangePolyline(popravljeniVertexi, _lomljenka, tr);

				#endregion

				if (t != Poly3dType.SimplePoly3d)
				{
					_lomljenka.ConvertToPolyType(t);
				}
				_lomljenka.RecordGraphicsModified(true);
				acEditor.WriteMessage("\nDone");
				tr.Commit();
			}//commit
		}


		///<summary>This method let the user to enter the elevation points that will be used for interpolating the 3dpolyline.</summary>
		/// <param name="poly3d">3Dpolyline that will be later editted.</param>
		/// <param name="acDocument"></param>
		/// <param name="extrapolate"></param>
		/// <param name="tr"></param>
		/// <returns></returns>
		private List<Point3d> VnesiTockeInVisine(Polyline3d poly3d, Document acDocument, out bool extrapolate, Transaction tr)
		{
			var acEditor = acDocument.Editor;
			var acDataBase = acDocument.Database;
			var tocke = new List<Point3d>();
			extrapolate = false;
			int i = 0;
			bool first = false, last = false;

			#region Korisnik odabire tocke na 3Dpl-u i unosi joj visine
			// Loops until Enter after at least two points, Cancel, or the Extrapolate keyword.
			while (true)
			{
				#region Unos XY koordinate
				PromptPointOptions ppo = NastaviPromptPointOpt(i, first, last);
				PromptPointResult ppr = acDocument.Editor.GetPoint(ppo);
				if (ppr.Status == PromptStatus.Cancel)
				{
					return null;
				}
				else if (ppr.Status == PromptStatus.None)
				{
					break;
				}

				Point3d pt3d = ppr.Value;

				// The keyword means First on pick one, Last on pick two, and Extrapolate from pick
				// three on.
				if (ppr.Status == PromptStatus.Keyword)
				{
					if (i == 0)
					{
						pt3d = poly3d.StartPoint;
						first = true;
					}
					else if (i == 1)
					{
						pt3d = poly3d.EndPoint;
						last = true;
					}
					else
					{
						extrapolate = true;
						break;
					}
				}

				// Points must coincide with an existing vertex within tolerance, not just lie on a
				// segment.
				if (!JeElement(pt3d, poly3d, tr))
				{
					acEditor.WriteMessage("\nThe point is not on selected polyline.".Translate());
					continue;
				}

				if (ZeIzbranaTocka(pt3d, tocke))
				{
					acEditor.WriteMessage("\nCannot select the same point twice.".Translate());
					continue;
				}
				#endregion
				#region Unos Z koordinate
				PromptDoubleOptions pdo = NastaviPromptDoubleOpt(i, pt3d);
				PromptDoubleResult pdr = acDocument.Editor.GetDouble(pdo);
				if (pdr.Status == PromptStatus.Cancel)
				{
					return null;
				}
				else if (pdr.Status == PromptStatus.None)
				{
					// Enter at the elevation prompt drops this point and asks for the same vertex
					// number again.
					continue;
				}

				pt3d = new Point3d(pt3d.X, pt3d.Y, pdr.Value);

				tocke.Add(pt3d);

				i++;
				#endregion
			}
			#endregion
			return tocke;
		}

		///<summary>This method sets the point on 3Dpolyline options.</summary>
		/// <param name="i"></param>
		/// <param name="first"></param>
		/// <param name="last"></param>
		/// <returns></returns>
		private PromptPointOptions NastaviPromptPointOpt(int i, bool first, bool last)
		{
			PromptPointOptions ppo = new PromptPointOptions("");
			ppo.Message = "\nSelect vertex " + (i + 1).ToString();
			if (i == 0)
			{
				ppo.Keywords.Add("First", "First".Translate());
				ppo.Keywords.Default = "First";
			}
			if (i == 1)
			{
				ppo.Keywords.Add("Last", "Last".Translate());
				ppo.Keywords.Default = "Last";
			}

			// Finishing is allowed only after two points, so interpolation always has a pair.
			if (i > 1)
			{
				ppo.AllowNone = true;
				// Extrapolate is offered only when both ends were not already picked, since
				// otherwise nothing lies beyond them.
				if (!(first && last))
				{
					ppo.Keywords.Add("Extrapolate", "Extrapolate".Translate());
				}
			}
			if (i > 1)
			{
				ppo.Message += " " + "or press Enter to finish".Translate();
			}
			return ppo;
		}

		///<summary>This method checkes if the selected point is on 3Dpolyline.</summary>
		/// <param name="Pt3d">Selected point.</param>
		/// <param name="poly3d">3D polyline.</param>
		/// <param name="tr">Transaction.</param>
		/// <returns></returns>
		private bool JeElement(Point3d Pt3d, Polyline3d poly3d, Transaction tr)
		{
			bool flag = false;
			foreach (ObjectId verOID in poly3d)
			{
				PolylineVertex3d ver = tr.GetObject(verOID, OpenMode.ForRead) as PolylineVertex3d;
				// Erased vertices are skipped so they can't match a pick.
				if (((ver.Position.GetAsVector() - Pt3d.GetAsVector()).Length < _toleranca) && !ver.IsErased)
				{
					flag = true;
					break;
				}
			}
			return flag;
		}

		///<summary>This method checkes if the point has already been selected.</summary>
		/// <param name="Pt3d">Selected point.</param>
		/// <param name="seznamTock">Already picked points.</param>
		/// <returns></returns>
		private bool ZeIzbranaTocka(Point3d Pt3d, List<Point3d> seznamTock)
		{
			bool flag = false;
			foreach (Point3d tocka in seznamTock)
			{
				if (new Vector2d(Pt3d.X - tocka.X, Pt3d.Y - tocka.Y).Length < _toleranca)
				{
					flag = true;
					break;
				}
			}
			return flag;
		}

		///<summary>This method sets the parametres for entering the elevation options.</summary>
		/// <param name="i">Index.</param>
		/// <param name="Pt3d">Selected XYZ point.</param>
		/// <returns></returns>
		private PromptDoubleOptions NastaviPromptDoubleOpt(int i, Point3d Pt3d)
		{
			PromptDoubleOptions pdo = new PromptDoubleOptions("");
			pdo.AllowNone = true;
			pdo.DefaultValue = Pt3d.Z;
			pdo.Message = "\nEnter vertex".Translate() + " " + (i + 1).ToString() + " " + "elevation.".Translate();
			return pdo;
		}

		///<summary>This method interpolates the elevation of 3dpoints.</summary>
		/// <param name="tocke">Enetered elevated points.</param>
		/// <param name="poly3d">3Dpolyline.</param>
		/// <param name="tr"></param>
		/// <param name="extrapolate">Should we extrapolate.</param>
		/// <returns></returns>
		private List<Point3d> Poracunaj(List<Point3d> tocke, Polyline3d poly3d, Transaction tr, bool extrapolate = false)
		{
			//sortiraj odabrane tocke - pretvori visine u ostale vertex tocke
			//spremi sve vertexe u novo polje
			//spremi index vertexa koji odgovara visini u novo polje
			//vse od prve odabrane tocke do zadnje odabrane tocke
			//nastavi interpolaciju visin na prve vertex točke s prve odabrane točke na preostale
			//nastavi interpolaciju visin na zadnje vertex točke s zadnje odabrane točke
			List<Point3d> vertex3dPoints = new List<Point3d>();

			// Erased vertices are dropped so indexes line up with ChangePolyline, which drops them
			// the same way.
			List<ObjectId> poly3dVertexOids = poly3d.Cast<ObjectId>().ToList();

			//if polyline's vertex has been removed
			poly3dVertexOids.RemoveAll(oid => oid.IsErased);

			#region The vertices of 3D polyline that are equal to the ones that were selected
			for (int i = 0; i < poly3dVertexOids.Count; i++)
			{
				vertex3dPoints.Add((tr.GetObject(poly3dVertexOids[i], OpenMode.ForRead) as PolylineVertex3d).Position);
			}

			// Indexes come back in polyline order, not pick order, so consecutive pairs bound
			// adjacent spans.
			var orderIndexes = GetOrderedIndexList(tocke, vertex3dPoints);
			#endregion

			//calculate the new elevation
			for (int i = 0; i < tocke.Count - 1; i++)
			{
				Geom.Interpolate(orderIndexes[i], orderIndexes[i + 1], vertex3dPoints);
			}

			if (extrapolate)
			{
				Geom.Extrapolate(orderIndexes, vertex3dPoints);
			}
			return vertex3dPoints;
		}

		///<summary>This method returns the indexes of the vertices that match the entered points and sets their elevations.</summary>
		/// <param name="tocke">Entered elevated points.</param>
		/// <param name="poly3dVertices">Vertex points of the 3D polyline.</param>
		/// <returns></returns>
		private List<int> GetOrderedIndexList(List<Point3d> tocke, List<Point3d> poly3dVertices)
		{
			var orderIndexes = new List<int>();
			for (int i = 0; i < poly3dVertices.Count; i++)
			{
				var oneVertex = poly3dVertices[i].GetAsVector();
				// Matching uses XY only, because the picked point already carries its new
				// elevation.
				oneVertex = new Vector3d(oneVertex.X, oneVertex.Y, 0);
				for (int j = 0; j < tocke.Count; j++)
				{
					var selectVertex = tocke[j].GetAsVector();
					selectVertex = new Vector3d(selectVertex.X, selectVertex.Y, 0);
					if ((oneVertex - selectVertex).Length < _toleranca)
					{
						orderIndexes.Add(i);
						// The matched vertex takes the entered elevation before interpolation
						// reads it.
						poly3dVertices[i] = new Point3d(poly3dVertices[i].X, poly3dVertices[i].Y, tocke[j].Z);
						// A vertex matches at most one picked point; the first match in pick order
						// wins.
						break;
					}
				}
			}

			return orderIndexes;
		}

		///<summary>This method changes the ELevation of 3D polyline.</summary>
		/// <param name="popravljeniVertexi">Entered vertexes.</param>
		/// <param name="poly3d">3Dpolyline.</param>
		/// <param name="tr"></param>
		public void ChangePolyline(List<Point3d> popravljeniVertexi, Polyline3d poly3d, Transaction tr)
		{
			// Erased ids are removed the same way as in Poracunaj so index i matches
			// popravljeniVertexi[i].
			List<ObjectId> vertexOids = poly3d.Cast<ObjectId>().ToList();

			//if polyline's vertex has been removed
			for (int i = 0; i < vertexOids.Count; i++)
			{
				if (vertexOids[i].IsErased)
				{
					vertexOids.RemoveAt(i);
					// Stepping back keeps the next id from being skipped after RemoveAt.
					i--;
				}
			}
			for (int i = 0; i < vertexOids.Count; i++)
			{
				var vertex3d = tr.GetObject(vertexOids[i], OpenMode.ForWrite) as PolylineVertex3d;

				var trV1 = vertex3d.Position.GetAsVector();
				var popravljeniVertexV1 = popravljeniVertexi[i].GetAsVector();
				// Only changed vertices are written, avoiding needless modifications; X and Y are
				// kept and just Z changes.
				if ((trV1 - popravljeniVertexV1).Length > _toleranca)
				{
					vertex3d.Position = new Point3d(vertex3d.Position.X, vertex3d.Position.Y, popravljeniVertexi[i].Z);
				}
				// Each vertex goes back to read mode right after editing.
				vertex3d.DowngradeOpen();
			}
		}
		#endregion
	}
}
