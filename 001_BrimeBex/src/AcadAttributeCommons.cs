/*
 * Provides helpers for block attributes: tests text for field markers and MText formatting codes,
 * doubles backslashes, and pairs attribute references with definitions by tag and occurrence
 * order. It also rebuilds a block reference's attributes from its definition and reads multileader
 * attributes. GetAllEntitiesWithFieldCodes fills a static snapshot of ids and texts.
 * UpdateFieldCodeReference, which AttributesSYNC calls for each replaced reference, rewrites only
 * entries in that snapshot. The snapshot must therefore be filled for the same database before
 * syncing, or field links to the old attributes are left unchanged.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Geometry;
using BrimeBex;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using OpenMode = Autodesk.AutoCAD.DatabaseServices.OpenMode;
using System.Runtime.CompilerServices;
namespace BrimeBex
{
	public class AcadAttributeCommons
	{
		/// <summary>
		/// Built on the first call to TextStringHasFormat and reused by every later call.
		/// </summary>
		private static List<string> sFormatCodes;
		public static string MessageBoxTitle = "PELREDEX";

		/// <summary>
		/// Returns false for null; otherwise true when the text holds "%&lt;" followed later by
		/// "&gt;%", compared case-insensitively through the Visual Basic Like operator.
		/// </summary>
		public static bool TextStringHasFields(string textstring)
		{
			if (textstring == null)
			{
				return false;
			}

#pragma warning disable
			// The pattern means any text, then "%<", anything, then ">%", then anything, so "Area
			// %<x>% m2" matches while "%< open" does not.
			return LikeOperator.LikeString(textstring, "*%<*>%*", CompareMethod.Text);
#pragma warning restore
		}
		/// <summary>
		/// Returns true as soon as any listed MText code occurs as a plain substring, and false for
		/// null or when none occurs.
		/// </summary>
		public static bool TextStringHasFormat(string textstring)
		{
			if (textstring == null)
			{
				return false;
			}

			if (sFormatCodes == null)
			{
				sFormatCodes = new List<string>() { MText.StackStart, MText.FontChange, MText.ObliqueChange, MText.WidthChange, MText.HeightChange, MText.ColorChange, MText.UnderlineOn, MText.AlignChange, MText.OverlineOn, MText.NonBreakSpace };
				sFormatCodes.Add(MText.StrikethroughOn);
			}
			foreach (string sListItem in sFormatCodes)
			{
				if (textstring.Contains(sListItem))
				{
					return true;
				}
			}
			return false;
		}
		/// <summary>
		/// Doubles every backslash except one that begins a "\P" paragraph break; a trailing
		/// backslash is doubled as well. Null and empty input come back unchanged, which keeps
		/// Substring(0, 1) from running on an empty string.
		/// </summary>
		internal static string NormalizeText(string s)
		{
			int i = 0;

			if (s == null)
			{
				return s;
			}
			if (s == "")
			{
				return s;
			} do
			{
				// Example: "a\Lb\Pc" has a backslash before "L", which becomes "a\\Lb\Pc". The
				// index then steps over the inserted backslash, and the later "\P" is left alone.
				// The loop bound is read again after each insert, so the grown string is fully
				// scanned.
				if (s.Substring(i, 1) == "\\")
				{
					// A lone backslash at the end becomes two, and the extra step moves the index
					// past the end so the loop stops.
					if (i + 1 >= s.Length)
					{
						s = s.Substring(0, i) + "\\\\";
						i = i + 1;
					}
					else if (s.Substring(i + 1, 1) != "P")
					{
						s = s.Substring(0, i) + "\\\\" + s.Substring(i + 1);
						i = i + 1;
					}
				}
				i = i + 1;
			} while (i <= s.Length - 1);
			return s;
		}

		public static string MAttributeText(AttributeReference attref)
		{
			return NormalizeText(attref.MTextAttribute.Text);
		}

		/// <summary>
		/// Finds the definition for a reference by tag, ignoring case, and by occurrence. If attref
		/// is the second reference tagged "X" in the collection, the result is the second
		/// non-constant definition tagged "X" in the block named by bref. Returns null when there
		/// is no such definition.
		/// </summary>
		public static AttributeDefinition FindAttributeDef(AttributeReference attref, BlockReference bref, AcadDrawing mDwg)
		{
			Transaction tran = mDwg.Transaction;
			BlockTableRecord btr = (BlockTableRecord)tran.GetObject(mDwg.Blocks(OpenMode.ForRead)[bref.Name], OpenMode.ForRead);
			AttributeCollection attcoll = bref.AttributeCollection;
			List<string> lstAttTags = new List<string>();
			List<string> lstADefTags = new List<string>();
			string tag, adeftag;
			// One-based occurrence of attref's tag, counting every tag collected up to and
			// including attref itself. If attref is never met it stays 0, so nothing can match and
			// null is returned.
			int kount = 0;
			// find kount by counting how many attributes in collection with the same tag come before the passed attref
			foreach (ObjectId attrefid in attcoll)
			{
				if (!attrefid.IsErased)
				{
					AttributeReference acref = (AttributeReference)tran.GetObject(attrefid, OpenMode.ForRead);
					tag = acref.Tag.ToUpper();
					lstAttTags.Add(tag);
					if (acref == attref)
					{
						foreach (string s in lstAttTags)
						{
							if (s == tag)
							{
								kount++;
							}
						}
						break;
					}
				}
			}
			// Find all attribute definitions in the block definition
			foreach (ObjectId attdefid in btr)
			{
				AttributeDefinition adef = null;
				try
				{
					adef = tran.GetObject(attdefid, OpenMode.ForRead) as AttributeDefinition;
					// Constant definitions are not counted, so the definition-side count follows
					// the same numbering as the reference side. Objects that fail to open are
					// skipped silently.
					if (adef != null && !adef.Constant)
					{
						adeftag = adef.Tag.ToUpper();
						lstADefTags.Add(adeftag);
						if (adeftag == attref.Tag.ToUpper())
						{
							int i = 0;
							foreach (string s in lstADefTags)
							{
								if (s == adeftag)
								{
									i++;
								}
							}
							// i is how many definitions with this tag have been seen so far; the
							// first one whose count equals kount is returned.
							if (i == kount)
								return adef;

						}
					}
				}
				catch
				{
				}
			}

			return null;
		}

		/// <summary>
		/// Changes the working database to the block's database, unlocks bref's layer and opens the
		/// definition and reference for write. If any of that fails, it restores the database and
		/// returns with nothing changed. It then pairs definitions with references, erases unpaired
		/// references, builds new references with the old text and field links, and finally
		/// restores the working database and the unlocked layers.
		/// </summary>
		public static void AttributesSYNC(BlockTableRecord btr, BlockReference bref, Transaction tran, bool keepExistingFound = false, bool preserveDestinationStyle = false)
		{
			UnlockLayer unlocker = new UnlockLayer();
			Database priorWD = HostApplicationServices.WorkingDatabase;
			HostApplicationServices.WorkingDatabase = btr.Database;

			try
			{
				unlocker.Unlock(bref, tran);
				btr.UpgradeOpen();
				bref.UpgradeOpen();
			}
			catch (System.Exception)
			{
				HostApplicationServices.WorkingDatabase = priorWD;
				return;
			}

			// Find all attribute definitions in the block definition
			AttributeCollection attcoll = bref.AttributeCollection;
			AttributeDefinition adef;
			List<string> lstADefTags = new List<string>();
			List<string> lstAttTags = new List<string>();
			List<AttributeReference> lstAttRefs = new List<AttributeReference>();
			List<AttributeDefinition> lstAttDefs = new List<AttributeDefinition>();
			string adeftag, tag;
			AttributeReference attref;
			ObjectContextCollection occ;
			foreach (ObjectId attdefid in btr)
			{
				adef = null;
				try
				{
					adef = tran.GetObject(attdefid, OpenMode.ForRead, true) as AttributeDefinition;
					// Unlike FindAttributeDef, invisible definitions are left out here, so
					// references belonging to them go unpaired and are erased below.
					if (adef != null && !adef.Constant && !adef.Invisible)
					{
						adeftag = adef.Tag.ToUpper();
						// j is this definition's occurrence of its tag, and k counts references
						// with the same tag. Example: definitions A, B, A and references A, A, B;
						// the second A definition has j = 2 and pairs with the second A reference,
						// where k reaches 2.
						int j = 0;
						lstADefTags.Add(adeftag);
						foreach (string s in lstADefTags)
						{
							if (s == adeftag)
							{
								j++;
							}
						}
						lstAttDefs.Add(adef);
						bool bFound = false;
						lstAttTags.Clear();
						foreach (ObjectId attrefid in attcoll)
						{
							if (!(attrefid.IsErased))
							{
								attref = (AttributeReference)tran.GetObject(attrefid, OpenMode.ForRead);
								tag = attref.Tag.ToUpper();
								int k = 0;
								if (tag == adeftag)
								{
									lstAttTags.Add(tag);
								}
								k = lstAttTags.Count;
								if (tag == adeftag && j == k)
								{
									lstAttRefs.Add(attref);
									bFound = true;
									break;
								}

							}
						}
						if (!bFound)
						{
							// The null placeholder keeps lstAttRefs index-aligned with lstAttDefs,
							// which the creation loop relies on when it reads lstAttRefs[i].
							lstAttRefs.Add(null);
						}
					}
				}
				catch (System.Exception)
				{
				}
			}

			// Remove any full attribute references from the occurence without a tracking attdef
			foreach (ObjectId attrefid in attcoll)
			{
				if (!attrefid.IsErased)
				{
					attref = tran.GetObject(attrefid, OpenMode.ForRead, true) as AttributeReference;
					// Any reference not paired above is erased; a failure on one reference is
					// ignored so the rest are still processed.
					if (!(lstAttRefs.Contains(attref)))
					{
						try
						{
							unlocker.Unlock(attref, tran);
							attref.UpgradeOpen();
							attref.Erase(true);
						}
						catch
						{
						}
					}
				}
			}
			occ = btr.Database.ObjectContextManager.GetContextCollection(StringsAndThings.arrowAndRunning + "TEXT");
			int i = -1;
			// For a non-annotative block reference, every scale except the current one is removed
			// first. New attributes copy their contexts from bref, so they receive at most the
			// current scale.
			if (bref.Annotative == AnnotativeStates.False)
			{
				try
				{
					bref.UpgradeOpen();
				}
				catch
				{
				}
				foreach (AnnotationScale acs in occ)
				{
					if (bref.HasContext(acs) && acs.Name != occ.CurrentContext.Name)
					{
						bref.RemoveContext(acs);
					}
				}
			}
			foreach (AttributeDefinition was_adef in lstAttDefs)
			{
				i++;
				attref = lstAttRefs[i];
				// A new reference is built for every definition unless keepExistingFound is set
				// and a paired reference exists. With that flag, only missing attributes are
				// added.
				if (!(attref != null & keepExistingFound))
				{
					AttributeReference newattref = new AttributeReference();
					bool wasAnnotative = false;

					// wasAnnotative records that the definition itself was switched here, so both
					// it and the new reference are set back to non-annotative once the new
					// reference is appended.
					if (was_adef.Annotative == AnnotativeStates.False)
					{
						unlocker.Unlock(was_adef, tran);
						was_adef.UpgradeOpen();
						was_adef.Annotative = AnnotativeStates.True;
						wasAnnotative = true;
					}
					try
					{
						unlocker.Unlock(newattref, tran);
						unlocker.Unlock(attref, tran);
						// The new reference takes its properties from the definition, placed
						// through bref's block transform.
						newattref.SetAttributeFromBlock(was_adef, bref.BlockTransform);

						// With preserveDestinationStyle, placement, style, height, alignment and
						// thickness are taken from the old reference instead of the definition.
						if (preserveDestinationStyle && attref != null)
						{
							newattref.AlignmentPoint = attref.AlignmentPoint;
							newattref.TextStyleId = attref.TextStyleId;
							newattref.Height = attref.Height;
							newattref.VerticalMode = attref.VerticalMode;
							newattref.HorizontalMode = attref.HorizontalMode;
							newattref.Justify = attref.Justify;
							newattref.Thickness = attref.Thickness;
						}

						// Note that annotatives break if we AppendAttributes before upgrading from being false
						bref.AttributeCollection.AppendAttribute(newattref);
						tran.AddNewlyCreatedDBObject(newattref, true);
						newattref.UpgradeOpen();
						// Now that it is appended we can set the string
						if (attref != null)
						{

							string attText;

							// get any fields
							attText = attref.IsMTextAttribute ? attref.MTextAttribute.getMTextWithFieldCodes() : attref.getTextWithFieldCodes();


							SetTextForAttribute(newattref, attText, tran);
							attref.UpgradeOpen();
							// change any references to fields in the user graphics
							UpdateFieldCodeReference(attref.ObjectId, newattref.ObjectId, tran);
							attref.Erase(true);
							attref.Dispose();
						}

						if (wasAnnotative)
						{
							newattref.Annotative = AnnotativeStates.False;
							// Add annotative contexts
							foreach (AnnotationScale acs in occ)
							{
								// The new reference receives every annotation scale the block
								// reference still has, and ForceAnnoAllVisible below shows it at
								// all of them.
								if (bref.HasContext(acs))
								{
									newattref.AddContext(acs);
								}
							}

							newattref.ForceAnnoAllVisible = true;
							was_adef.Annotative = AnnotativeStates.False;
						}
						if (wasAnnotative || bref.Annotative == AnnotativeStates.False)
						{
							if (newattref.IsMTextAttribute)
							{
								// For a multiline attribute, the inner MText is moved to the
								// attribute's position, given the block reference's scales and set
								// back on the attribute. UpdateMTextAttribute then applies the change.
								MText newmt = newattref.MTextAttribute;
								newmt.Location = newattref.Position;
								newmt.Annotative = AnnotativeStates.False;
								newmt.ForceAnnoAllVisible = true;
								foreach (AnnotationScale acs in occ)
								{
									if (bref.HasContext(acs))
									{
										newmt.AddContext(acs);
									}
								}
								newattref.MTextAttribute = newmt;

								newattref.UpdateMTextAttribute();
							}
						}
					}
					catch (System.Exception ex)
					{
						// A failure on one definition is written to the editor and the loop goes
						// on to the next; a failure to write the message is ignored.
						try
						{
							Commons1.ThisEditor().WriteMessage(Environment.NewLine + "AttributesSYNC " + ex.Message);
						}
						catch
						{
						}
					}
				}
			}

			HostApplicationServices.WorkingDatabase = priorWD;
			unlocker.Restore();

		}

		/// <summary>
		/// Maps an object id to its field code or text. GetAllEntitiesWithFieldCodes replaces it,
		/// UpdateFieldCodeReference searches it, and it stays as filled until the next rescan.
		/// </summary>
		private static Dictionary<ObjectId, string> idsAndTextStrings = new Dictionary<ObjectId, string>();

		/// <summary>
		/// Scans every block table record in db, including layouts. A field code from an entity's
		/// field dictionary takes priority. Otherwise the entry holds MText contents or definition
		/// text, and block references add each attribute reference's text, with its field codes,
		/// under that reference's own id.
		/// </summary>
		public static void GetAllEntitiesWithFieldCodes(Database db)
		{
			idsAndTextStrings = new Dictionary<ObjectId, string>();
			using (Transaction tran = db.TransactionManager.StartTransaction())
			{
				foreach (ObjectId objid in (BlockTable)tran.GetObject(db.BlockTableId, OpenMode.ForRead))
				{
					foreach (ObjectId id in (BlockTableRecord)tran.GetObject(objid, OpenMode.ForRead))
					{
						if (!id.IsErased)
						{
							Entity ent = tran.GetObject(id, OpenMode.ForRead) as Entity;
							if (ent.ExtensionDictionary.IsValid)
							{
								if (!(ent.ExtensionDictionary.IsErased))
								{
									DBDictionary dbdict = tran.GetObject(ent.ExtensionDictionary, OpenMode.ForRead) as DBDictionary;
									if (dbdict.Contains(StringsAndThings.arrowAndRunning + "ACFD_FIELD"))
									{
										ObjectId dictid = dbdict.GetAt(StringsAndThings.arrowAndRunning + "ACFD_FIELD");
										foreach (DBDictionaryEntry item in (DBDictionary)tran.GetObject(dictid, OpenMode.ForRead))
										{
											try
											{
												ObjectId fieldid = item.Value;
												Field fld = tran.GetObject(fieldid, OpenMode.ForRead) as Field;
												if (fld != null)
												{
													// Dictionary.Add throws on a second field for the
													// same entity; the catch swallows that, so only the
													// first field code found per entity is kept.
													string fieldCode = fld.GetFieldCode(FieldCodeFlags.FieldCode | FieldCodeFlags.EscapeBackslash);
													idsAndTextStrings.Add(id, fieldCode);
												}
											}
											catch (System.Exception)
											{
											}
										}
									}
								}
							}
							MText mt = ent as MText;
							if (mt != null)
							{
								if (!(idsAndTextStrings.ContainsKey(id)))
								{
									idsAndTextStrings.Add(id, mt.Contents);
								}
							}
							else
							{
								AttributeDefinition adef = ent as AttributeDefinition;
								if (adef != null)
								{
									if (!(idsAndTextStrings.ContainsKey(id)))
									{
										idsAndTextStrings.Add(id, adef.TextString);
									}
								}
								else
								{
									BlockReference bref = ent as BlockReference;
									if (bref != null)
									{
										foreach (ObjectId attrefId in bref.AttributeCollection)
										{
											if (!(attrefId.IsErased))
											{
												AttributeReference attref = tran.GetObject(attrefId, OpenMode.ForRead) as AttributeReference;
												if (attref != null)
												{
													if (!(idsAndTextStrings.ContainsKey(attrefId)))
													{
														idsAndTextStrings.Add(attrefId, attref.getTextWithFieldCodes());
													}
												}
											}
										}
									}
								}
							}
						}
					}
				}
				tran.Commit();
			}
		}

		/// <summary>
		/// Both ids are turned into strings with that prefix and the opening parenthesis removed.
		/// Every snapshot entry whose text contains the old string is opened for write and has it
		/// replaced with the new string, in its field's code when it has a field.
		/// </summary>
		public static void UpdateFieldCodeReference(ObjectId oldId, ObjectId newId, Transaction tran)
		{
			string oldIdString = oldId.ToString().Replace(StringsAndThings.arrowAndRunning, "").Replace("(", "");
			string newIdString = newId.ToString().Replace(StringsAndThings.arrowAndRunning, "").Replace("(", "");
			foreach (KeyValuePair<ObjectId, string> idAndstr in idsAndTextStrings.Where((KeyValuePair<ObjectId, string> entry) => entry.Value.Contains(oldIdString)))
			{
				Entity ent = tran.GetObject(idAndstr.Key, OpenMode.ForWrite) as Entity;
				MText mt = ent as MText;
				if (mt != null && !mt.HasFields)
				{
					mt.Contents = mt.Contents.Replace(oldIdString, newIdString);
				}
				else
				{
					AttributeDefinition adef = ent as AttributeDefinition;
					if (adef != null && !adef.HasFields)
					{
						adef.TextString = adef.TextString.Replace(oldIdString, newIdString);
					}
					else
					{
						AttributeReference attref = ent as AttributeReference;
						if (attref != null && !attref.HasFields)
						{
							attref.TextString = attref.TextString.Replace(oldIdString, newIdString);
						}
						else
						{
							if (ent.HasFields)
							{
								// For text with a field, whose shown text is the field's value,
								// the id is replaced inside the attached field's code, and the
								// _FldIdWithT tag is switched to _FldIdWithoutT before the code is
								// set back.
								ObjectId fldid = ent.GetField();
								Field fld = tran.GetObject(fldid, OpenMode.ForWrite) as Field;
								string fldCode = fld.GetFieldCode();
								fldCode = fldCode.Replace(oldIdString, newIdString);
								fldCode = fldCode.Replace("%<" + "\\_FldIdWithT", "%<" + "\\_FldIdWithoutT");
								fld.SetFieldCode(fldCode);
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// bdefID is always reset, then set to the leader's block content. Returns null when the
		/// leader is null or has no block content, and an empty list when the block has no
		/// attribute definitions. Otherwise it returns ids of non-constant definitions the leader
		/// holds an attribute for. The optional lists receive the plain text and the field-coded
		/// text in the same order as those ids.
		/// </summary>
		public static List<ObjectId> GetMLeaderAttributes(MLeader leader, Transaction tran, ref ObjectId bdefID, List<string> textstrings = null, List<string> textcodestrings = null)
		{
			bdefID = ObjectId.Null;
			if (leader != null && leader.BlockContentId != ObjectId.Null)
			{
				List<ObjectId> lst = new List<ObjectId>();
				bdefID = leader.BlockContentId;
				BlockTableRecord btr = (BlockTableRecord)tran.GetObject(bdefID, OpenMode.ForRead);
				if (btr.HasAttributeDefinitions)
				{
					foreach (ObjectId attdefId in btr)
					{
						AttributeDefinition adef = tran.GetObject(attdefId, OpenMode.ForRead) as AttributeDefinition;
						if (adef != null && !adef.Constant)
						{
							AttributeReference attref = leader.GetBlockAttribute(attdefId);
							if (attref != null)
							{
								lst.Add(attdefId);
								if (textstrings != null)
								{
									textstrings.Add(attref.TextString);
								}
								if (textcodestrings != null)
								{
									textcodestrings.Add(attref.getTextWithFieldCodes());
								}
							}
						}
					}
				}
				return lst;
			}

			return null;
		}

		/// <summary>
		/// Empty text or skipfield writes the text literally. Otherwise the text is turned into a
		/// field attached to the attribute, and on any failure the text is written literally
		/// instead. Multiline attributes are refreshed at the end in every case.
		/// </summary>
		public static void SetTextForAttribute(AttributeReference newattref, string textcode, Transaction tran, bool skipfield = false)
		{
			if (textcode == "" || skipfield)
			{
				newattref.TextString = textcode;
			}
			else
			{
				Field fld = new Field(textcode);
				newattref.SetField(fld);
				try
				{
					if (newattref.ObjectId != ObjectId.Null)
					{
						// The field is registered with the transaction only when the attribute is
						// already in the database; AttributesSYNC appends its new reference before
						// calling here.
						tran.AddNewlyCreatedDBObject(fld, true);
					}
					if (fld.Database == Commons1.ThisDatabase())
					{
						fld.Evaluate();
					}
					if (newattref.IsMTextAttribute)
					{
						newattref.MTextAttribute.SetField(fld);
					}
					// A field outside the current drawing's database is never evaluated, and it is
					// treated like a failed evaluation. Throwing sends both cases to the
					// literal-text branch below.
					if (!(fld.Database == Commons1.ThisDatabase()) || fld.EvaluationStatus.Status != FieldEvaluationStatus.Success)
					{
						throw new System.Exception("Evaluating field failed");
					}
				}
				catch (System.Exception)
				{
					if (newattref.IsMTextAttribute)
					{
						// For multiline attributes, "″" characters are turned back into
						// backslashes before the text is stored as MText contents.
						newattref.MTextAttribute.Contents = textcode.Replace("″", "\\");
					}
					else
					{
						newattref.TextString = textcode;
					}
				}
				fld.Dispose();
			}
			if (newattref.IsMTextAttribute)
			{
				newattref.UpdateMTextAttribute();
			}
		}
	}
}
