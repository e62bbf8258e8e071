/*
 * Shows one or more icon-and-text messages on a button-derived tip whose only visible state is the
 * Messages collection. Messages can be filled in three ways: the constructors, the Message
 * dependency property (one message with the icon value MessageDialogCanvas.Icon.None), or the
 * DatatipMessages dependency property (a list copied in). Setting either dependency property
 * clears Messages first, so whichever is set last wins. Placement is a dependency property with a
 * BottomLeft default, read by MessagePopupAdorner when it positions the tip.
 */
using System.Collections.Generic;
using System.Windows.Controls;
using System.Windows;
using dramevel.nw.nwbc.core.implementation.SettingsDialog.ValidationRules;
using System.Collections.ObjectModel;
using dramevel.nw.nwbc.core.implementation.ui.dialogs;

namespace dramevel.nw.nwbc.core.implementation.Adorners
{
    public class DataTip : Button
    {
        /// <summary>
        /// Placement goes through its dependency property, and Messages starts with exactly this
        /// one entry.
        /// </summary>
        public DataTip(PlacementMode placement, string iconSource, string message)
        {
            Placement = placement;
            Messages.Add(new Message(iconSource, message));
        }
        
        /// <summary>
        /// Items are copied in order into this tip's own collection, so adding to the passed list
        /// later does not change what the tip shows.
        /// </summary>
        public DataTip(PlacementMode placement, List<Message> messages)
        {
            Placement = placement;
            foreach(Message message in messages)
            {
                Messages.Add(message);
            }
        }

        public DataTip()
        {
        }

        #region Properties

        public string Message
        {
            get
            {
                return (string)GetValue(MessageProperty);
            }
            set
            {
                SetValue(MessageProperty, value);
            }
        }

        /// <summary>
        /// Any new Message text replaces the whole collection with a single entry, and a null text
        /// becomes an empty string.
        /// </summary>
        static void OnPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            DataTip datatip = d as DataTip;
            datatip.Messages.Clear();
            datatip.Messages.Add(new Message(MessageDialogCanvas.Icon.None, (e.NewValue as string) ?? string.Empty));
        }

        public List<Message> DatatipMessages
        {
            get
            {
                return (List<Message>)GetValue(DatatipMessagesProperty);
            }
            set
            {
                SetValue(DatatipMessagesProperty, value);
            }
        }

        /// <summary>
        /// Messages is cleared and refilled from the new list, and a null list leaves it empty;
        /// adding to the list already set raises no callback, because the property value itself has
        /// not changed.
        /// </summary>
        static void OnDatatipMessagesPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            DataTip datatip = d as DataTip;

            List<Message> messages = e.NewValue as List<Message>;
            if(datatip != null)
            {
                datatip.Messages.Clear();
                if (messages != null)
                {
                    foreach (var msg in messages)
                    {
                        datatip.Messages.Add(msg);
                    }

                }
            }
            
        }

        public PlacementMode Placement
        {
            get
            {
                return (PlacementMode)GetValue(PlacementProperty);
            }
            set
            {
                SetValue(PlacementProperty, value);
            }
        }

        /// <summary>
        /// There is no setter, so every input path edits this one instance and bindings to it stay
        /// valid.
        /// </summary>
        public ObservableCollection<Message> Messages
        {
            get
            {
                return _messages;
            }
        }

        #endregion

        #region Private members
        private readonly ObservableCollection<Message> _messages = new ObservableCollection<Message>();
        public static readonly DependencyProperty MessageProperty =
            DependencyProperty.Register("Message",
            typeof(string), typeof(DataTip),
            new UIPropertyMetadata(string.Empty, OnPropertyChanged));

        public static readonly DependencyProperty DatatipMessagesProperty =
            DependencyProperty.Register("DatatipMessages",
            typeof(List<Message>), typeof(DataTip),
            new UIPropertyMetadata(new List<Message>(), OnDatatipMessagesPropertyChanged));

        /// <summary>
        /// No change callback here; the value only matters when the adorner next runs its arrange
        /// pass.
        /// </summary>
        public static readonly DependencyProperty PlacementProperty =
            DependencyProperty.Register("Placement",
            typeof(PlacementMode), typeof(DataTip),
            new UIPropertyMetadata(PlacementMode.BottomLeft));
        #endregion
    }
}
