/*
 * Choose the menu appearance for sub-menu and popup-menu bar controls. Each class narrows the base
 * bar control to its own control type and, when that control has an owner, takes the appearance
 * from it. Otherwise it falls back to the base appearance.
 */
namespace DevExpress.XtraBars.ViewInfo {
    using System.Windows.Forms;
    using DevExpress.XtraBars.Controls;
    using DevExpress.XtraBars.Helpers;
    using DevExpress.Utils.Drawing;
    using DevExpress.Utils.Drawing.Helpers;
    using DevExpress.XtraBars.Localization;
    using DevExpress.XtraBars.Ribbon.ViewInfo;
    using DevExpress.XtraBars.Ribbon;
    using DevExpress.XtraBars.InternalItems;
    using DevExpress.XtraEditors;

    public class SubMenuBarControlViewInfo : CustomSubMenuBarControlViewInfo {
        public SubMenuBarControlViewInfo(BarManager manager, BarDrawParameters parameters, CustomControl bar) 
            : base(manager, parameters, bar) {
        }
        protected override MenuAppearance PopupAppearance {
            get {
                // Take the appearance from the container item whose link opened this sub-menu.
                // Links of other types, or no control at all, fall through to the base appearance.
                if(BarControl != null && BarControl.OwnerLink is BarCustomContainerItemLink) {
                    BarCustomContainerItemLink customLink = BarControl.OwnerLink as BarCustomContainerItemLink;
                    return customLink.Item.MenuAppearance;
                }
                return base.PopupAppearance;
            }
        }
        /// <summary>
        /// The `as` cast yields null when the control is another type, which the null check in
        /// PopupAppearance handles.
        /// </summary>
        public virtual SubMenuBarControl BarControl {
            get { return base.BarControl as SubMenuBarControl; }
        }
    }
    public class PopupMenuBarControlViewInfo : CustomSubMenuBarControlViewInfo {
        public PopupMenuBarControlViewInfo(BarManager manager, BarDrawParameters parameters, CustomControl bar) 
            : base(manager, parameters, bar) {
        }
        protected override MenuAppearance PopupAppearance {
            get {
                // Use the popup menu's own appearance only when the control is bound to a menu.
                if(BarControl != null && BarControl.Menu != null) {
                    return BarControl.Menu.MenuAppearance;                    
                }
                return base.PopupAppearance;
            }
        }
        /// <summary>
        /// Like the sub-menu version, this gives null for controls that are not popup-menu bar
        /// controls.
        /// </summary>
        public virtual PopupMenuBarControl BarControl {
            get { return base.BarControl as PopupMenuBarControl; }
        }
    }
}
