using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace MiniCAD
{
    public class PointS
    {
        public string Name;
        public double X;
        public double Y;
        /// <summary>
        /// H stays 0 unless the three- or four-argument constructor sets it.
        /// </summary>
        public double H;
        public PointS()
        { }
        public PointS(double x,double y)
        {
            X = x;
            Y = y;
        }
        public PointS(int x,int y)
        {
            X = x;
            Y = y;
        }

        public PointS(double x,double y,double h)
        {
            X = x;
            Y = y;
            H = h;
        }
        public PointS(string name,double x, double y, double h)
        {
            Name = name;
            X = x;
            Y = y;
            H = h;
        }
        public Point ToPoint()
        {
            // The casts truncate toward zero, so (2.7, -2.7) becomes (2, -2).
            return new Point((int)X, (int)Y);
        }

        public PointF ToPointF()
        {
            return new PointF((float)X, (float)Y);
        }

    }
    public class LineS
    {
        public string Name;
        /// <summary>
        /// Set only by the two-point constructor; it stays 0 after the default constructor and is
        /// not recomputed if p1 or p2 change later.
        /// </summary>
        public double LineLength;
        public PointS p1 = new PointS();
        public PointS p2 = new PointS();

        public LineS()
        { }
        public LineS(PointS p1,PointS p2)
        {
            this.p1 = p1;
            this.p2 = p2;
            LineLength = GetLinelength(p1, p2);
        }

        public double GetLinelength(PointS p1,PointS p2)
        {
            // A missing endpoint yields length 0 instead of an exception.
            if (p1 == null || p2 == null)
                return 0;
            // Planar Euclidean distance that ignores H, e.g. (0,0) to (3,4) gives 5.
            double a = Math.Sqrt((p2.X - p1.X) * (p2.X - p1.X) + (p2.Y - p1.Y) * (p2.Y - p1.Y));
            return a;
        }
    }
    public class RectangleS
    {
        public RectangleS()
        { }
    }
    public class PloyS
    {
        public string Name;
        public int pointnum; // 折线上点的个数
        public List<PointS> PointList;

        public PloyS()
        { PointList = new List<PointS>(); }

        public PloyS(List<PointS> PointList)
        {
            // A null list becomes an empty one; a non-null list is stored by reference, so the
            // caller's later edits show up here.
            this.PointList = PointList ?? new List<PointS>();
        }
        public PloyS(List<Point> PL) // PL中只包含X和Y的值 H的值暂未设置
        {
            PointList = new List<PointS>();
            for (int i=0;i< PL.Count();i++)
            {
                // Each point is named by its index ("0", "1", …) and given H = 0.
                PointList.Add(new PointS(i.ToString(), PL[i].X, PL[i].Y, 0));
            }
        }
    }
}
