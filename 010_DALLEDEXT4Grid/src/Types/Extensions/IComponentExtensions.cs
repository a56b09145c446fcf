using System.ComponentModel;
using System.Windows.Forms;

namespace DALLEDEX.T4Grid.Types.Extensions
{
	public static class IComponentExtensions
	{
		/// <summary>
		/// Gets a value indicating whether the component is in design mode.
		/// </summary>
		/// <returns><c>true</c> if this control is in design mode; otherwise, <c>false</c>.</returns>
		public static bool IsInDesignMode(this IComponent component)
		{
			var isDesignMode = false;
			// A null component, or a parent chain that ends without a site, reports false.
			if(component != null)
			{
				var isite = component.Site;
				if(isite != null)
					isDesignMode = isite.DesignMode;
				else if(component is Control)
					isDesignMode = ((Control)component).Parent.IsInDesignMode();
			}
			return isDesignMode;
		}
	}
}
