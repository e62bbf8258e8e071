/*
 * A GroupBox for the new tab page that carries its position and the item count on the page as
 * dependency properties. It also carries Description, IconName and Title strings for its template.
 * A mouse press on the template part named Header moves keyboard focus to the group box itself.
 * Its automation peer reports the class name NewTabPageGroupBox. It turns IndexOnPage and
 * AllCountOnPage into a one-based position in set and a size of set for UI Automation clients.
 */
using System.Windows;
using System.Windows.Automation.Peers;
using System.Windows.Controls;
using System.Windows.Input;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    public class NewTabPageGroupBox : GroupBox
    {
        /// <summary>
        /// the underlying item's index on its parent(i.e. groupbox)
        /// </summary>
        public static readonly DependencyProperty IndexOnPageProperty =
            DependencyProperty.Register("IndexOnPage",
                typeof(int), typeof(NewTabPageGroupBox),
                new PropertyMetadata(0));

        /// <summary>
        /// the whole item count on its parent(i.e. groupbox)
        /// </summary>
        public static readonly DependencyProperty AllCountOnPageProperty =
            DependencyProperty.Register("AllCountOnPage",
                typeof(int), typeof(NewTabPageGroupBox),
                new PropertyMetadata(0));

        /// <summary>
        /// Description, IconName and Title are registered without metadata, so they default to
        /// null.
        /// </summary>
        public static readonly DependencyProperty DescriptionProperty =
            DependencyProperty.Register("Description",
                typeof(string), typeof(NewTabPageGroupBox));
        public static readonly DependencyProperty IconNameProperty =
            DependencyProperty.Register("IconName",
                typeof(string), typeof(NewTabPageGroupBox));
        public static readonly DependencyProperty TitleProperty =
            DependencyProperty.Register("Title",
                typeof(string), typeof(NewTabPageGroupBox));

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            // The Header part is looked up as a Grid. If the template lacks it or it is another
            // type, no handler is attached.
            var headerBorder = GetTemplateChild("Header") as Grid;
            if (null != headerBorder)
                headerBorder.MouseDown += Border_MouseDown;
        }

        public int IndexOnPage
        {
            get { return (int)GetValue(IndexOnPageProperty); }
            set { SetValue(IndexOnPageProperty, value); }
        }

        public int AllCountOnPage
        {
            get { return (int)GetValue(AllCountOnPageProperty); }
            set { SetValue(AllCountOnPageProperty, value); }
        }

        private void Border_MouseDown(object sender, MouseButtonEventArgs e)
        {
            // Focus goes to the group box, not to the part that was pressed. The event is not
            // marked handled.
            Keyboard.Focus(this);
        }

        public string Description
        {
            get { return (string)GetValue(DescriptionProperty); }
            set { SetValue(DescriptionProperty, value); }
        }

        public string IconName
        {
            get { return (string)GetValue(IconNameProperty); }
            set { SetValue(IconNameProperty, value); }
        }

        public string Title
        {
            get { return (string)GetValue(TitleProperty); }
            set { SetValue(TitleProperty, value); }
        }

        protected override AutomationPeer OnCreateAutomationPeer()
        {
            // Supplies the peer that turns this control's IndexOnPage and AllCountOnPage into
            // automation set values.
            return new NewTabPageGroupBoxAutomationPeer(this);
        }
    }

    public class NewTabPageGroupBoxAutomationPeer : GroupBoxAutomationPeer
    {
        public NewTabPageGroupBoxAutomationPeer(NewTabPageGroupBox owner)
           : base(owner)
        { }

        protected override string GetClassNameCore()
        {
            return "NewTabPageGroupBox";
        }

        protected override int GetSizeOfSetCore()
        {
            // The base value stays as the result when the owner is not a NewTabPageGroupBox.
            int result = base.GetSizeOfSetCore();
            NewTabPageGroupBox groupBox = Owner as NewTabPageGroupBox;
            if (null != groupBox)
            {
                // AllCountOnPage is used as is, so an unset count reports its default of 0.
                result = groupBox.AllCountOnPage;
            }
            return result;
        }

        protected override int GetPositionInSetCore()
        {
            int result = base.GetPositionInSetCore();
            NewTabPageGroupBox groupBox = Owner as NewTabPageGroupBox;
             if (null != groupBox)
             {
                 // Example: IndexOnPage 2 with AllCountOnPage 5 is reported as position 3 of 5.
                 result = groupBox.IndexOnPage + 1; //the index is zero based
             }
             return result;
        }
    }
}
