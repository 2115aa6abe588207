/*
 * Handles drag and drop for COM clients. Each drag enter, drag over and drop event is rewrapped so
 * that handlers see a DataObjectWrapper around the incoming data. The effect the handlers choose
 * is copied back to the original event. The DragEnter handler subscribed in the constructor
 * accepts file drops as copy operations.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using Aras.Client.Controls.Drag;


namespace Aras.Client.Controls
{
    [ComVisible(true), Guid("23B9B543-798F-4FA0-9493-5F72D22E8CEC"), ComSourceInterfaces(typeof(IDragControlComEvents))]
    public class DragControl : UserControl, IDragControlComIncoming
    {
        private System.ComponentModel.IContainer components;

        public DragControl()
        {
            InitializeComponent();
            // Because it is subscribed here, this handler runs inside base.OnDragEnter and sees
            // the rewrapped arguments.
            this.DragEnter += new DragEventHandler(Dialog_DragEnter);
        }

        protected override CreateParams CreateParams
        {
            get
            {
                CreateParams cp = base.CreateParams;
                cp.ExStyle |= 0x20;
                return cp;
            }
        }

        /// <summary>
        /// Trace: base.OnDragEnter raises DragEnter with newArgs, Dialog_DragEnter sets
        /// newArgs.Effect, and the last line carries that value back to drgevent, which the caller
        /// reads. Without that line the handler's choice would be lost; OnDragOver and OnDragDrop
        /// follow the same steps.
        /// </summary>
        protected override void OnDragEnter(DragEventArgs drgevent)
        {
            DataObjectWrapper dataObjectWrapper = new DataObjectWrapper(drgevent);

            DragEventArgs newArgs = new DragEventArgs(
                dataObjectWrapper,
                drgevent.KeyState,
                drgevent.X,
                drgevent.Y,
                drgevent.AllowedEffect,
                drgevent.Effect);

            base.OnDragEnter(newArgs);

            drgevent.Effect = newArgs.Effect;
        }

        protected override void OnDragOver(DragEventArgs drgevent)
        {
            DataObjectWrapper dataObjectWrapper = new DataObjectWrapper(drgevent);

            DragEventArgs newArgs = new DragEventArgs(
                dataObjectWrapper,
                drgevent.KeyState,
                drgevent.X,
                drgevent.Y,
                drgevent.AllowedEffect,
                drgevent.Effect);

            base.OnDragOver(newArgs);

            drgevent.Effect = newArgs.Effect;
        }

        protected override void OnDragDrop(DragEventArgs drgevent)
        {
            DataObjectWrapper dataObjectWrapper = new DataObjectWrapper(drgevent);

            DragEventArgs newArgs = new DragEventArgs(
                dataObjectWrapper,
                drgevent.KeyState,
                drgevent.X,
                drgevent.Y,
                drgevent.AllowedEffect,
                drgevent.Effect);

            base.OnDragDrop(newArgs);

            drgevent.Effect = newArgs.Effect;
        }

        /// <summary>
        /// Data offering the FileDrop format gets Copy; any other data gets None.
        /// </summary>
        private void Dialog_DragEnter(object sender, DragEventArgs e)
        {
            // check if the type of data being dragged will be handled DataFormats
            e.Effect = e.Data.GetDataPresent(DataFormats.FileDrop) ? DragDropEffects.Copy : DragDropEffects.None;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
        }
    }
}
