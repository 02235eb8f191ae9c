/*
 * Registers the check box region with the host under the tag checkbox and supplies the single menu
 * button that inserts a new one. It offers no clipboard formats, context menu items or drag and
 * drop file types, and the drag and drop array stays null until Initialize creates an empty one.
 */
using System;
using SMath.Controls;
using SMath.Manager;

namespace CheckBoxPlugin
{
	public class Implementer : IPluginCustomRegion
	{
		DragAndDropFileType[] dragAndDropFileTypes;

		string IPluginCustomRegion.TagName
		{
			get
			{
				return "checkbox";
			}
		}

		Type IPluginCustomRegion.RegionType
		{
			get
			{
				return (typeof(CheckBoxRegion));
			}
		}

		RegionBase IPluginCustomRegion.CreateNew(SessionProfile sessionProfile)
		{
			return new CheckBoxRegion(sessionProfile);
		}

		DragAndDropFileType[] IPluginCustomRegion.DragAndDropFileTypes
		{
			get
			{
				return dragAndDropFileTypes;
			}
		}

		string[] IPluginCustomRegion.SupportedClipboardFormats
		{
			get
			{
				return (new string[] { });
			}
		}

		MenuButton[] IPluginCustomRegion.GetContextMenuItems(MenuContext context)
		{
			return new MenuButton[0];
		}
		MenuButton[] IPluginCustomRegion.GetMenuItems(SessionProfile sessionProfile)
		{
			// The label is the Russian word for checkbox when the current language abbreviation is
			// RUS, and Checkbox otherwise.
			MenuButton b = new MenuButton(
				sessionProfile.CurrentLanguage.Abbr == "RUS" ? "Флажок" : "Checkbox", new ButtonAction(InsertCheckbox));
			b.Behavior = MenuButtonBehavior.FreeRegion;
			return new MenuButton[] { b };
		}

		void InsertCheckbox(MenuButtonArgs args)
		{
			args.CurrentRegion = new CheckBoxRegion(args.SessionProfile);
		}

		void IPlugin.Initialize()
		{
			this.dragAndDropFileTypes = new DragAndDropFileType[0];
		}
		void IDisposable.Dispose()
		{
		}
	}
}
