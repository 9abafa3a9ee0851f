/*
 * Borderless floating form that holds the signature help state: the items, the active signature
 * and the active parameter index. Its SignatureHelpDrawable reads that state through getSigData on
 * each paint. SetSignatureHelpItems loads items, resets both indices to zero and redraws, and
 * setting ActiveParameterIndex also redraws. The cursor position given with the items is stored so
 * callers can read it back later through PositionWhenSigHelpProvided.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using Ed.Common;
using Eto.Drawing;
using Eto.Forms;

using Point = Eto.Drawing.Point;

namespace Ed.Eto.forms
{
    internal class SignatureHelpWindow : FloatingForm
    {
        public bool FormHasBeenClosed;
        SignatureHelpDrawable sigHelpDw;


        /// <summary>
        /// The position passed with the last non-empty item set, or (0, 0) after an empty or null
        /// set.
        /// </summary>
        private (int, int) sigHelpProvidedPosition;

        private int activeSignature;
        private int activeParameterIndex;
        /// <summary>
        /// Created once and only cleared and refilled, so getSigData always returns the same
        /// collection.
        /// </summary>
        private ObservableCollection<SignatureHelpItem> signatureHelpItems;

        public bool HasSignatureHelpItems => signatureHelpItems != null && signatureHelpItems.Count > 0;

        public SignatureHelpWindow(Action callWhenClosing)
        {
            signatureHelpItems = new ObservableCollection<SignatureHelpItem>();

            Init(callWhenClosing: callWhenClosing);
        }

        public void SetWindowLocation(int x, int y)
        {
            Location = new Point(x, y);
        }

        public void SetSignatureHelpItems(IList<SignatureHelpItem> signatureHelpItems, (int, int) sigHelpProvidedPosition)
        {
            // The position is reset before the check, so empty or null input leaves (0, 0) and an
            // empty list.
            this.sigHelpProvidedPosition = (0, 0);
            this.signatureHelpItems.Clear();

            if (signatureHelpItems != null && signatureHelpItems.Count > 0)
            {
                this.sigHelpProvidedPosition = sigHelpProvidedPosition;
                foreach (var item in signatureHelpItems)
                {
                    this.signatureHelpItems.Add(item);
                }
            }

            // With no items, neither index is reset and no redraw is requested.
            if (this.signatureHelpItems.Count > 0)
            {
                activeSignature = 0;
                activeParameterIndex = 0;
                Redraw();
            }
        }

        public void NextSignature()
        {
            if (signatureHelpItems.Count > 0)
            {
                // Wraps from the last signature to the first, e.g. with 3 items 2 becomes 0; no
                // redraw is requested here, so the change shows at the next paint.
                activeSignature = activeSignature == signatureHelpItems.Count - 1 ? 0 : activeSignature + 1;
            }
        }

        public void PreviousSignature()
        {
            if (signatureHelpItems.Count > 0)
            {
                // Wraps from the first signature to the last.
                activeSignature = activeSignature == 0 ? signatureHelpItems.Count - 1 : activeSignature - 1;
            }
        }

        public int ActiveParameterIndex
        {
            get => activeParameterIndex;
            set
            {
                // No range check is done here; the drawable clamps a too-large index to the last
                // parameter.
                activeParameterIndex = value;
                Redraw();
            }
        }

        public (int, int) PositionWhenSigHelpProvided()
        {
            return sigHelpProvidedPosition;
        }

        /// <summary>
        /// The tuple order matches the drawable's Item1 to Item3.
        /// </summary>
        private (ObservableCollection<SignatureHelpItem>, int, int) getSigData()
        {
            return (SignatureHelpItems, ActiveSignature, ActiveParameterIndex);
        }

        private void SetClientSize(int width, int height)
        {
            this.ClientSize = new Size(width, height);
        }

        private void Init(Action callWhenClosing)
        {
            // Passing the method group lets the drawable read the current state on each paint, not
            // a copy taken at construction.
            sigHelpDw = new SignatureHelpDrawable(getSigDataFunc: getSigData, setClientSize: SetClientSize);

            this.ClientSize = new Size(600, 200);
            this.WindowStyle = WindowStyle.None;
            this.ShowActivated = false;
            var layout = new TableLayout
            {
                Rows = { sigHelpDw }
            };
            this.Content = layout;
            

            this.Closing += (s, e) => { 
                FormHasBeenClosed = true;
                callWhenClosing?.Invoke();
            };
        }

        public int ActiveSignature => activeSignature;

        private void Redraw()
        {
            // Invalidate schedules a repaint; the null check covers a call made before the
            // drawable exists.
            sigHelpDw?.Invalidate();
        }

        public ObservableCollection<SignatureHelpItem> SignatureHelpItems => signatureHelpItems;
    }
}
