namespace Interop.SAPFEWSELib
{
	// Types of the GUI scripting type library that its classes name but that no part declares.
	// No member of them is called, so they are declared without members.
	public interface GuiComponent { }
	public interface GuiComponentCollection { }
	public interface GuiCollection { }

	public interface ISapAbapEditorTarget { }
	public interface ISapOkCodeFieldTarget { }
	public interface ISapPasswordField { }
	public interface ISapPictureTarget { }
	public interface ISapRadioButtonTarget { }
	public interface ISapChartTarget { }
	public interface ISapScrollContainerTarget { }

	public interface GuiAbapEditor : ISapAbapEditorTarget { }
	public interface GuiOkCodeField : ISapOkCodeFieldTarget { }
	public interface GuiPasswordField : ISapPasswordField { }
	public interface GuiPicture : ISapPictureTarget { }
	public interface GuiRadioButton : ISapRadioButtonTarget { }
	public interface GuiSapChart : ISapChartTarget { }
	public interface GuiScrollContainer : ISapScrollContainerTarget { }
	public interface GuiSplitterContainer : ISapSplitterContainerTarget { }
	public interface GuiStage : ISapStageTarget { }
	public interface GuiStatusPane : ISapStatusPaneTarget { }
	public interface GuiStatusbar : ISapStatusbarTarget { }
	public interface GuiStatusbarLink : ISapStatusbarLinkTarget { }
	public interface GuiTab : ISapTabTarget { }
}
