/*
 * Declares delegates for created object-card commands and for data-source content changes.
 */
using System;

namespace Solvetix.Core.Mapping
{
	public delegate void ObjectCardCommandCreatedDelegate(object sender, ObjectCardCommandCreatedEventArgs e);

	public delegate void DataSourceContentsChangedEventHandler(object sender, EventArgs e);
}
