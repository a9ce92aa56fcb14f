/*
 * Serializes one SharePoint field definition as a Field XML element whose child elements carry its
 * names, flags, default value, type information and parent list. The caller supplies an open
 * XmlWriter positioned where the element belongs. The method writes the start element and the
 * children, then closes the element in a finally block, so the writer stays balanced even when a
 * property read throws.
 */
using System;
using System.Xml;
using Microsoft.SharePoint;
using AgentCore;

namespace DataCollection
{
	internal class FieldCollector
	{
		private SPField currentField;

		/// <summary>
		/// CalloutMenu, CalloutMenuAllowed and EntityPropertyName are fixed values, false and empty
		/// strings, written for every field regardless of its own settings.
		/// </summary>
		public bool CalloutMenu
		{
			get
			{
				return false;
			}
		}

		public string CalloutMenuAllowed
		{
			get
			{
				return "";
			}
		}

		public string EntityPropertyName
		{
			get
			{
				return "";
			}
		}

		/// <summary>
		/// Errors are logged and not rethrown, so a failing property leaves a Field element holding
		/// only the children written before it.
		/// </summary>
		internal void WriteFieldData(SPField field, XmlWriter writer)
		{
			try
			{
				// A null field writes no start element, so the finally block writes no end
				// element either.
				if (field != null)
				{
					this.currentField = field;
					writer.WriteStartElement("Field");
					XmlWriterExtensions.WriteElement<string>(writer, "Name", field.StaticName);
					XmlWriterExtensions.WriteElement<string>(writer, "InternalName", field.InternalName);
					XmlWriterExtensions.WriteElement<bool?>(writer, "AllowDeletion", field.AllowDeletion);
					XmlWriterExtensions.WriteElement<bool>(writer, "CalloutMenu", this.CalloutMenu);
					XmlWriterExtensions.WriteElement<string>(writer, "CalloutMenuAllowed", this.CalloutMenuAllowed);
					XmlWriterExtensions.WriteElement<bool>(writer, "CanBeDeleted", field.CanBeDeleted);
					XmlWriterExtensions.WriteElement<bool>(writer, "DisplayedInEditForm", field.CanBeDisplayedInEditForm);
					// Element names don't always follow the SPField property read:
					// IsHiddenThroughUserInterface carries CanToggleHidden, and
					// FieldCrawlBySearchEngine carries NoCrawl; consumers go by the element names.
					XmlWriterExtensions.WriteElement<bool>(writer, "IsHiddenThroughUserInterface", field.CanToggleHidden);
					XmlWriterExtensions.WriteElement<bool>(writer, "IsDefaultListField", field.DefaultListField);
					XmlWriterExtensions.WriteElement<string>(writer, "DefaultValue", field.DefaultValue);
					XmlWriterExtensions.WriteElement<string>(writer, "Description", field.Description);
					XmlWriterExtensions.WriteElement<string>(writer, "DirectionOfReadingOrder", field.Direction);
					XmlWriterExtensions.WriteElement<string>(writer, "DisplaySize", field.DisplaySize);
					XmlWriterExtensions.WriteElement<bool>(writer, "EnforceUniqueValues", field.EnforceUniqueValues);
					XmlWriterExtensions.WriteElement<string>(writer, "EntityPropertyName", this.EntityPropertyName);
					// A missing lookup writes an empty element instead of being skipped, so every
					// Field has the same set of children; the same holds for FieldValueType and
					// ParentList.
					if (field.FieldTypeDefinition != null)
					{
						XmlWriterExtensions.WriteElement<string>(writer, "FieldTypeDefinition", field.FieldTypeDefinition.TypeName);
					}
					else
					{
						XmlWriterExtensions.WriteElement<string>(writer, "FieldTypeDefinition", "");
					}
					if (field.FieldValueType != null)
					{
						// FullName gives the namespace-qualified CLR type name, e.g.
						// System.String.
						XmlWriterExtensions.WriteElement<string>(writer, "FieldValueType", field.FieldValueType.FullName);
					}
					else
					{
						XmlWriterExtensions.WriteElement<string>(writer, "FieldValueType", "");
					}
					XmlWriterExtensions.WriteElement<string>(writer, "Group", field.Group.ToString());
					XmlWriterExtensions.WriteElement<bool>(writer, "IsFilterable", field.Filterable);
					XmlWriterExtensions.WriteElement<bool>(writer, "FilterableNoRecurrence", field.FilterableNoRecurrence);
					XmlWriterExtensions.WriteElement<bool>(writer, "IsDerivedFromBaseType", field.FromBaseType);
					XmlWriterExtensions.WriteElement<bool>(writer, "Hidden", field.Hidden);
					XmlWriterExtensions.WriteElement<Guid>(writer, "Id", field.Id);
					XmlWriterExtensions.WriteElement<bool>(writer, "IsIndexable", field.Indexable);
					XmlWriterExtensions.WriteElement<bool>(writer, "IsIndexed", field.Indexed);
					XmlWriterExtensions.WriteElement<bool>(writer, "ListItemMenu", field.ListItemMenu);
					XmlWriterExtensions.WriteElement<bool>(writer, "FieldCrawlBySearchEngine", field.NoCrawl);
					if (field.ParentList != null)
					{
						XmlWriterExtensions.WriteElement<string>(writer, "ParentList", field.ParentList.Title);
					}
					else
					{
						XmlWriterExtensions.WriteElement<string>(writer, "ParentList", "");
					}
					XmlWriterExtensions.WriteElement<bool>(writer, "IsReadOnlyField", field.ReadOnlyField);
					XmlWriterExtensions.WriteElement<bool>(writer, "IsFieldRequiredValue", field.Required);
					XmlWriterExtensions.WriteElement<string>(writer, "Scope", field.Scope);
					XmlWriterExtensions.WriteElement<bool>(writer, "Sortable", field.Sortable);
					XmlWriterExtensions.WriteElement<string>(writer, "StaticName", field.StaticName);
					XmlWriterExtensions.WriteElement<string>(writer, "Title", field.Title);
					XmlWriterExtensions.WriteElement<string>(writer, "Type", field.TypeAsString);
					XmlWriterExtensions.WriteElement<int>(writer, "Version", field.Version);
				}
			}
			catch (Exception exception)
			{
				ErrorLogHost.ErrorLogger.Current().WriteEntry("FieldCollector", "GetFieldData", new string[]
				{
					exception.Message
				});
			}
			finally
			{
				// Mirrors the start-element condition, so the end element is written exactly when
				// a start element was, including after an exception.
				if (field != null)
				{
					writer.WriteEndElement();
				}
			}
		}
	}
}
