/*
 * Lets XAML attach command triggers to a FrameworkElement through two attached properties: Trigger
 * for a single trigger and Triggers for a collection. When either property gets a new value, its
 * change callback hands the element to each trigger's Initialize so the trigger can wire itself to
 * that element. A single CommandTrigger without a CommandTarget is first given the element as its
 * target. Triggers from an old value are left as they are when the property is replaced or
 * cleared.
 */
using System.Windows;

namespace dramevel.nw.nwbc.core.implementation.MVVM
{
    public static class CommandSource
    {
        /// <summary>
        /// The default value is null, and TriggerPropertyChanged runs whenever the value changes.
        /// </summary>
        public static readonly DependencyProperty TriggerProperty = DependencyProperty.RegisterAttached("Trigger",
            typeof (ICommandTrigger), typeof (CommandSource),
            new UIPropertyMetadata(null, TriggerPropertyChanged));
    
        public static ICommandTrigger GetTrigger(FrameworkElement source)
        {
            return (ICommandTrigger) source.GetValue(TriggerProperty);
        }

        public static void SetTrigger(FrameworkElement source, ICommandTrigger value)
        {
            source.SetValue(TriggerProperty, value);
        }

        private static void TriggerPropertyChanged(DependencyObject d, 
            DependencyPropertyChangedEventArgs e)
        {
            // source is null when the property is set on a DependencyObject that is not a
            // FrameworkElement, and the trigger is then initialized with null.
            var source = d as FrameworkElement;
            var trigger = e.NewValue as ICommandTrigger; 

            // A null new value, as when the property is cleared, skips initialization.
            if (trigger != null)
            {
                // If the command target is not set, then it will default to be the frameworkElement the commands appllies to.
                if (trigger is CommandTrigger && ((trigger as CommandTrigger).CommandTarget == null))
                {
                    (trigger as CommandTrigger).CommandTarget = source;
                }
                trigger.Initialize(source);
            }
        }
        #region CommandTriggers Attached Dependency Property

        public static readonly DependencyProperty TriggersProperty = DependencyProperty.RegisterAttached("Triggers",
              typeof(CommandTriggerCollection), typeof(CommandSource), new UIPropertyMetadata(OnTriggersPropertyChanged));

        private static void OnTriggersPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var source = d as FrameworkElement;
            var triggers = e.NewValue as CommandTriggerCollection; 
    
            if (triggers != null)
            {
                // Unlike the single Trigger path, this loop does not fill in CommandTarget.
                foreach(var t in triggers)
                {
                    ((ICommandTrigger)t).Initialize(source);
                }
            }
        }

        public static CommandTriggerCollection GetTriggers(DependencyObject obj)
        {
            return (CommandTriggerCollection)obj.GetValue(TriggersProperty);
        }

        public static void SetTriggers(DependencyObject obj, CommandTriggerCollection value)
        {
            obj.SetValue(TriggersProperty, value);
        }

        private static void TriggersPropertyChanged(DependencyObject d, 
            DependencyPropertyChangedEventArgs e)
        {
           var triggers = e.NewValue as CommandTriggerCollection;} 

            #endregion CommandTriggers Attached Dependency Property
    }
}
