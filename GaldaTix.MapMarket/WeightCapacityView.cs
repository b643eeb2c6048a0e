/*
 * Paints a single line of text showing a weight and a volume, optionally framed by text before and
 * after. Each value is drawn in the overload colour when its flag is set. Property setters store
 * the value, cache its measured size and call Redraw. The Paint handler then lays the parts out
 * left to right by adding up those cached widths. All sizes are measured again when the control is
 * created and when its font changes, and outside design mode nothing is drawn while Active is
 * false.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace GaldaTix.MapMarket
{
    public class WeightCapacityView : UserControl
    {
        #region Fields
        /// <summary>
        /// Gates both painting and Redraw; while false, the control paints nothing outside design
        /// mode.
        /// </summary>
        private Boolean active;
        private String beforeText;
        private String afterText;

        private Single weight;
        private Single capacity;
        /// <summary>
        /// Set only by the Weight and Capacity setters, which also measure it.
        /// </summary>
        private String textWeight;
        private String textCapacity;

        private Boolean overloadWeight;
        private Boolean overloadCapacity;
        /// <summary>
        /// Both values are shown until a caller turns them off.
        /// </summary>
        private Boolean showWeight=true;
        private Boolean showCapacity=true;

        private Color overloadColor;
        private Color normalColor;

        /// <summary>
        /// Measured only in Measure, so it stays zero until the control has been created or its
        /// font has changed.
        /// </summary>
        private SizeF sizeSpace;
        private SizeF sizeBeforeText;
        private SizeF sizeAfterText;
        private SizeF sizeWeight;
        private SizeF sizeCapacity;

        private IContainer components;
        #endregion

        public WeightCapacityView()
        {
            InitializeComponent();
        }


        #region Properties
        public Boolean Active
        {
            get { return active; }
            // Invalidates even when switching Active off, so the previous drawing is cleared; the
            // other setters repaint only while Active.
            set
            {
                active = value;
                Invalidate();
            }
        }

        public String BeforeText
        {
            get { return beforeText; }
            set
            {
                beforeText = value;
                // Measured at once with the current Font; a later font change measures it again.
                sizeBeforeText = MeasureString(beforeText);
                Redraw();
            }
        }

        public String AfterText
        {
            get { return afterText; }
            set
            {
                afterText = value;
                sizeAfterText = MeasureString(afterText);
                Redraw();
            }
        }

        public Single Weight
        {
            get { return weight; }
            set
            {
                weight = value;
                // With the format #,##0.00, a weight of 1234.5 becomes 1,234.50 under en-US
                // separators; the current culture decides which separators are used.
                textWeight = String.Format("Вес: {0:#,##0.00}", weight);
                sizeWeight = MeasureString(textWeight);
                Redraw();
            }
        }

        public Single Capacity
        {
            get { return capacity; }
            set
            {
                capacity = value;
                textCapacity = String.Format("Объем: {0:#,##0.00}", capacity);
                sizeCapacity = MeasureString(textCapacity);
                Redraw();
            }
        }

        protected override void OnCreateControl()
        {
            base.OnCreateControl();
            Measure();
        }

        public Boolean OverloadWeight
        {
            get { return overloadWeight; }
            set
            {
                overloadWeight = value;
                Redraw();
            }
        }

        public Boolean OverloadCapacity
        {
            get { return overloadCapacity; }
            set
            {
                overloadCapacity = value;
                Redraw();
            }
        }

        public Boolean ShowWeight
        {
            get { return showWeight; }
            set
            {
                showWeight = value;
                Redraw();
            }
        }

        public Boolean ShowCapacity
        {
            get { return showCapacity; }
            set
            {
                showCapacity = value;
                Redraw();
            }
        }

        public Color NormalColor
        {
            get
            {
                return normalColor;
            }
            set
            {
                normalColor = value;
                Redraw();
            }
        }

        public Color OverloadColor
        {
            get
            {
                return overloadColor;
            }
            set
            {
                overloadColor = value;
                Redraw();
            }
        }
        #endregion

        #region Private methods
        /// <summary>
        /// Skips the repaint while inactive, since Paint would draw nothing then.
        /// </summary>
        private void Redraw()
        {
            if (Active)
            {
                Invalidate();
            }
        }

        /// <summary>
        /// Creates and disposes a Graphics on each call, so every setter that measures pays that
        /// cost.
        /// </summary>
        private SizeF MeasureString(String text)
        {
            SizeF size;
            using (Graphics g = CreateGraphics())
            {
                size = g.MeasureString(text, Font);
            }
            return size;
        }

        protected override void OnFontChanged(EventArgs e)
        {
            base.OnFontChanged(e);
            Measure();
        }

        /// <summary>
        /// Refreshes every cached width, the space included, from the current Font.
        /// </summary>
        private void Measure()
        {
            sizeBeforeText = MeasureString(beforeText);
            sizeAfterText = MeasureString(afterText);
            sizeWeight = MeasureString(textWeight);
            sizeCapacity = MeasureString(textCapacity);

            sizeSpace = MeasureString(" ");
        }

        private void WeightCapacityView_Paint(Object sender, PaintEventArgs e)
        {
            // In the designer, only a placeholder string is drawn at the top-left margin.
            if(DesignMode)
            {
                using (var black = new SolidBrush(Color.Black))
                {
                    e.Graphics.DrawString("test string", Font, black, Margin.Left, Margin.Top);
                }
                return;
            }
            if (!Active)
            {
                return;
            }
            var g = e.Graphics;
            using(var normal=new SolidBrush(normalColor))
            using(var overload=new SolidBrush(overloadColor))
            {
                // x is the running left edge. For example, before text 20 wide, a space of 4 and a
                // weight of 60 put the capacity at 20+4+60+4 = 88.
                Single x = 0;
                if (!String.IsNullOrEmpty(beforeText))
                {
                    g.DrawString(beforeText, Font, normal, new PointF(x, 0));
                    x += sizeBeforeText.Width;
                }
                // One space is always drawn before the values, even when there is no before text.
                g.DrawString(" ", Font, normal, x, 0);
                x += sizeSpace.Width;
                if(showWeight)
                {
                    g.DrawString(textWeight, Font, (overloadWeight ? overload : normal), x, 0);
                    x += sizeWeight.Width;
                }
                if (showCapacity)
                {
                    // The separating space appears only when both values are shown.
                    if (showWeight)
                    {
                        g.DrawString(" ", Font, normal, x, 0);
                        x += sizeSpace.Width;
                    }
                    g.DrawString(textCapacity, Font, (overloadCapacity ? overload : normal), x, 0);
                    x += sizeCapacity.Width;
                }
                if(!String.IsNullOrEmpty(afterText))
                {
                    g.DrawString(afterText, Font, normal, new PointF(x, 0));
                    x += sizeAfterText.Width;
                }
            }
        }
        #endregion

        #region Designer
        protected override void Dispose(Boolean disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Painting is done by the Paint event handler wired here, not by overriding OnPaint.
        /// </summary>
        private void InitializeComponent()
        {
            SuspendLayout();
            AutoScaleDimensions = new SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            Name = "WeightCapacityView";
            Size = new Size(256, 27);
            Paint += WeightCapacityView_Paint;
            ResumeLayout(false);
        }
        #endregion
    }
}
