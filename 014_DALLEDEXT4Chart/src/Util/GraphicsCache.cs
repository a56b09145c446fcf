/*
 * Caches GDI+ pens keyed by color and width and solid brushes keyed by color, and collects other
 * disposables handed to Add, so drawing code can request the same pen or brush repeatedly and
 * release everything with one Dispose call. Objects returned from the Create methods are shared
 * between callers and stay owned by the cache. Callers must not dispose or change them
 * individually.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

namespace DALLEDEX.T4Chart.Util
{
    internal sealed class GraphicsCache : IDisposable
    {
        private Dictionary<(Color Color, int width), Pen> mCachedPens = new Dictionary<(Color Color, int width), Pen>();                           
        private Dictionary<Color, Brush> mCachedBrushes = new Dictionary<Color,Brush>();
        private List<IDisposable> mDisposeList = new List<IDisposable>();

        public GraphicsCache()
        {

        }

        /// <summary>
        /// Disposes the Add list, then the pens, then the brushes, each group in its own try. An
        /// exception is logged through Tracing.ErrorTrace and the other groups are still released,
        /// but it stops the rest of its own group and skips that group's Clear.
        /// </summary>
        public void Dispose()
        {
            try
            {
                foreach (var i in mDisposeList)
                {
                    i.Dispose();
                }
                mDisposeList.Clear();
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("GraphicsCache.Dispose(), Error: {0}", ex);
            }
            
            try
            {
                foreach (Pen p in mCachedPens.Values)
                {
                    p.Dispose();
                }
                mCachedPens.Clear();
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("GraphicsCache.Dispose(), Error: {0}", ex);
            }
            try
            {
                foreach (Brush p in mCachedBrushes.Values)
                {
                    p.Dispose();
                }
                mCachedBrushes.Clear();
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("GraphicsCache.Dispose(), Error: {0}", ex);
            }
        }

        /// <summary>
        /// Takes ownership of item, which is disposed with the cache before the pens and brushes.
        /// </summary>
        public void Add(IDisposable item) { mDisposeList.Add(item); }

        /// <summary>
        /// The one-argument overloads key pens with width 1, so CreatePen(c) and CreatePen(c, 1)
        /// return the same instance. Color keys compare the name as well as the ARGB value, so
        /// Color.Red and an equal FromArgb color get separate pens.
        /// </summary>
        public Pen CreatePen(Color color)
        {
            Pen p;
            _= mCachedPens.TryGetValue((color, 1), out p);
            
            if ( p == null )
            {
                p = new Pen(color);
                mCachedPens[(color, 1)] = p;
            }

            return p;
        }

        /// <summary>
        /// Color.FromArgb replaces the alpha of baseColor; for example, alpha 128 on opaque red
        /// gives half-transparent red, cached apart from opaque red.
        /// </summary>
        public Pen CreatePen(int alpha, Color baseColor)
        {
            var color = Color.FromArgb(alpha, baseColor);
            _= mCachedPens.TryGetValue((color, 1), out Pen p);
            
            if ( p == null )
            {
                p = new Pen(color);
                mCachedPens[(color, 1)] = p;
            }

            return p;
        }

        public Pen CreatePen(Color color, int width)
        {
            Pen p;
            _= mCachedPens.TryGetValue((color, width), out p);
            
            if ( p == null ) {
                p = new Pen(color, (float)width);
                mCachedPens[(color, width)] = p;
            }

            return p;
        }

        public Pen CreatePen(int alpha, Color baseColor, int width)
        {
            var color = Color.FromArgb(alpha, baseColor);
            _= mCachedPens.TryGetValue((color, width), out Pen p);
            
            if ( p == null )
            {
                p = new Pen(color, (float)width);
                mCachedPens[(color, width)] = p;
            }

            return p;
        }

        /// <summary>
        /// Returns one shared SolidBrush per color, created on the first request for that color.
        /// </summary>
        public Brush CreateBrush(Color color)
        {
            if (!mCachedBrushes.TryGetValue(color, out Brush p))
            {
                p = new SolidBrush(color);
                mCachedBrushes[color] = p;
            }

            return p;
        }

        public Brush CreateBrush(int alpha, Color baseColor)
        {
            var color = Color.FromArgb(alpha, baseColor);
            if (!mCachedBrushes.TryGetValue(color, out Brush p))
            {
                p = new SolidBrush(color);
                mCachedBrushes[color] = p;
            }

            return p;
        }
    }
}
