/*
 * Declares the callback signature that subscribers use to receive ActionUpdateEventArgs from a
 * sender.
 */
namespace ZalteRex.DWizard
{
	public delegate void ActionUpdateEventHandler (object sender, ActionUpdateEventArgs e);
}
