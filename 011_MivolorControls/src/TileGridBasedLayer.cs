/*
 * Keeps a map layer's tile bitmaps in an in-memory cache and paints them on a scaled, optionally
 * rotated grid. Subclasses only provide how one mosaic or discrete tile is loaded. In synchronous
 * painting each visible tile is loaded and drawn directly. In asynchronous painting cached tiles
 * are drawn at once, gaps are filled from a parent or child tile where possible, and missing tiles
 * are recorded as requested and loaded on background tasks that store the result and ask for a
 * repaint. Cache state is split into 16 buckets, each locked on its own. A change of orientation
 * or discrete image clears everything. StopLoading parks requests, and Dispose stops loading and
 * waits for running loads.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Threading;
using System.Windows.Forms;

namespace Mivolor.Controls
{
    public abstract class TileGridBasedLayer : Layer
    {
        #region Parallel data

        /// <summary>
        /// Per-bucket state, guarded by locking the instance: tiles queued for loading, tiles
        /// parked while loading is stopped, and finished bitmaps.
        /// </summary>
        private class ParallelData
        {
            public List<TileID> PausedTiles = new List<TileID>();
            public List<TileID> RequestedTiles = new List<TileID>();
            public SortedDictionary<TileID, Bitmap> LoadedTiles = new SortedDictionary<TileID, Bitmap>();
        }

        /// <summary>
        /// Precondition: every key character is '0' to '3', so the index falls in 0..15. Example:
        /// key "0231" gives i0 = 1 (last char) and i1 = 3, index 1*4+3 = 7; a one-char key "2"
        /// gives index 8 and an empty key gives bucket 0.
        /// </summary>
        ParallelData Data(TileID tileID)
        {  
            string key = tileID.MosaicQuadTreeKey;
            int length = key.Length;
            int i0 = 0;
            int i1 = 0;
            if (length > 0)
            {
                i0 = key[key.Length - 1] - '0';
                if (length > 1)
                    i1 = key[key.Length - 2] - '0';
            }
            return _parallelDatas[(i0 * 4) + i1];
        }

        /// <summary>
        /// ParallelData where datas are sent given the last two TileID chars.
        /// 16 ParallelData so that the TileID chars are {0,1,2,3} so that there are 16 combinations.
        /// </summary>
        ParallelData[] _parallelDatas = new ParallelData[] 
        {
            new ParallelData(),
            new ParallelData(),
            new ParallelData(),
            new ParallelData(),
            new ParallelData(),
            new ParallelData(),
            new ParallelData(),
            new ParallelData(),
            new ParallelData(),
            new ParallelData(),
            new ParallelData(),
            new ParallelData(),
            new ParallelData(),
            new ParallelData(),
            new ParallelData(),
            new ParallelData(),
        };
        #endregion

        /// <summary>
        /// Both flags are read and written under _finishingLock. _stopLoading pauses new loads;
        /// _finishing is set only by Dispose and is never cleared.
        /// </summary>
        bool _stopLoading = false;
        bool _finishing = false;
        object _finishingLock = new object();
        /// <summary>
        /// Number of background loads between their start check and their end; Dispose waits for it
        /// to reach zero.
        /// </summary>
        int _runningThreads = 0;
        const byte _MAX_RUNNING_THREADS = 5;

        public TileGridBasedLayer(MapContext mapContext) : base(mapContext)
        {
            
        }

        public abstract override bool IsEmpty
        {
            get;
        }

        public abstract override object Clone();

        /// <summary>
        /// Sets both flags first so no new background load starts counting. It then polls every 100
        /// ms until in-flight loads have decremented the counter. The calling thread blocks until
        /// every counted load has finished.
        /// </summary>
        public virtual void Dispose()
        {
            lock(_finishingLock)
            {
                _stopLoading = true;
                _finishing = true;
            }
            for (; ; )
            {
                lock (_finishingLock)
                {
                    if (_runningThreads == 0)
                        break;
                } 
                Thread.Sleep(100);
            }
        }

        ~TileGridBasedLayer()
        {
            Dispose();
        }
        private OrientationType _orientation;
        private DiscreteImageInfo _discreteImageInfo;
        private object semaphore = new object();

        /// <summary>
        /// Loads at most one missing tile synchronously on the caller's thread, walking the spiral
        /// order from the centre and stopping at the first tile that yields a bitmap.
        /// </summary>
        public void PrefetchTiles(MapMode mapMode)
        {
            lock(semaphore)
            {
                // Same change test as in PaintLayer: a new orientation, a discrete image appearing
                // or disappearing, or a different ObliqueID makes every cached tile stale.
                if (_orientation != mapMode.Orientation ||
                    (_discreteImageInfo == null && mapMode.DiscreteImageInfo != null) ||
                    (_discreteImageInfo != null && mapMode.DiscreteImageInfo == null) ||
                    (_discreteImageInfo != null && mapMode.DiscreteImageInfo != null && _discreteImageInfo.ObliqueID != mapMode.DiscreteImageInfo.ObliqueID))
                {
                    Invalidate();
                    _orientation = mapMode.Orientation;
                    _discreteImageInfo = mapMode.DiscreteImageInfo;
                }
            }


            foreach (TileID tileID in mapMode.TileGrid.TileSpiralLoad)
            {
                ParallelData data = Data(tileID);
                lock (data)
                {
                    if (!data.LoadedTiles.ContainsKey(tileID))
                    {
                        // The bucket lock is held during the load, so background tasks touching
                        // this bucket wait for it.
                        Bitmap bitmap = LoadTile(mapMode, tileID);
                        if (bitmap != null)
                        {
                            data.LoadedTiles.Add(tileID, bitmap);
                            break;
                        }
                    }
                }
            }
        }

        protected abstract Bitmap LoadMosaicTile(OrientationType orientation, TileID tileID);
        protected abstract Bitmap LoadDiscreteTile(DiscreteImageInfo discreteImageInfo, TileID tileID);

        /// <summary>
        /// Mosaic tiles are rotated in place to the view orientation unless north-up display is
        /// forced; discrete tiles are used as loaded. Any other view type gives null.
        /// </summary>
        private Bitmap LoadTile(MapMode mapMode, TileID tileID)
        {
            Bitmap bitmap = null;
            if (mapMode.View == ViewType.Mosaic)
            {
                bitmap = LoadMosaicTile(mapMode.Orientation, tileID);
                if (bitmap != null && !mapMode.IsForcedToDisplayNorthSideUp)
                {
                    DrawingUtils.RotateTile(bitmap, mapMode.Orientation);
                }
            }
            else if (mapMode.View == ViewType.Discrete)
            {
                bitmap = LoadDiscreteTile(mapMode.DiscreteImageInfo, tileID);
            }
            return bitmap;
        }

        /// <summary>
        /// Background loads that start after this park their tile in PausedTiles instead of loading
        /// it.
        /// </summary>
        public void StopLoading()
        {
            lock(_finishingLock)
            {
                _stopLoading = true;
            }
        }
        /// <summary>
        /// Parked tiles are re-dispatched by the next asynchronous paint, not here.
        /// </summary>
        public void ContinueLoading()
        {
            lock(_finishingLock)
            {
                _stopLoading = false;
            }
        }

        public override Bounds LayerBounds
        {
            get
            {
                return null;
            }
        }

        /// <summary>
        /// In-flight loads then find their tile no longer requested and discard their result.
        /// </summary>
        public override void Invalidate()
        {
            foreach (ParallelData data in _parallelDatas)
            {
                lock (data)
                {
                    data.RequestedTiles.Clear();
                    data.LoadedTiles.Clear();
                    data.PausedTiles.Clear();
                }
            }
        }

        protected override void RepaintSynchro(Graphics graphics, long drawCycle, MapMode mapMode)
        {
            PaintLayer(graphics, drawCycle, mapMode, true);
        }
        protected override void Repaint(Graphics graphics, long drawCycle, MapMode mapMode)
        {
            PaintLayer(graphics, drawCycle, mapMode, false);
        }

        /// <summary>
        /// Returns immediately when drawCycle is no longer the current cycle. The drawing is
        /// rechecked during the loops so an outdated paint stops early.
        /// </summary>
        private void PaintLayer(Graphics graphics, long drawCycle, MapMode mapMode, bool synchro)
        {
            if (!IsCurrentDrawing(drawCycle))
                return;

            // Tile rectangles are in unscaled grid units; the scale transform applied below maps
            // them to the output, including the printing factor.
            double finalScale = (mapMode.PrintingScaleFactor * mapMode.Scale);
            // Offsets are in tile-grid units and are scaled with the tiles by the graphics'
            // scale transform. Example: South on an 800x600 view gives (1056, 856). West gives (1056,
            // -256), and East gives (-256, 856).
            int offsetx = -256;
            int offsety = -256;
            //Changes offsets to paste tiles correctly when the map is rotated
            if (!mapMode.IsForcedToDisplayNorthSideUp && mapMode.View == ViewType.Mosaic)
            {
                if (mapMode.Orientation.Equals(OrientationType.South))
                {
                    offsetx = mapMode.Width + 256;
                    offsety = mapMode.Height + 256;
                }
                else if (mapMode.Orientation.Equals(OrientationType.West))
                {
                    offsetx = mapMode.Width + 256;

                }
                else if (mapMode.Orientation.Equals(OrientationType.East))
                {
                    offsety = mapMode.Height + 256;
                }
            }
            //Draw tiles together when the request is synchroneous
            if (synchro)
            {
                // The graphics state is saved so the scale transform does not leak to other
                // layers; Restore runs even when the loop breaks.
                GraphicsState state = graphics.Save();
                graphics.ScaleTransform((float)finalScale, (float)finalScale);
                foreach (TileID tileID in mapMode.TileGrid.TileSpiralLoad)
                {
                    if (!IsCurrentDrawing(drawCycle))
                        break;
                    // This path neither reads nor fills the cache: each tile is loaded and drawn
                    // straight away.
                    Bitmap bitmap = LoadTile(mapMode, tileID);
                    if (bitmap != null)
                    {   
                        RectangleF rect = mapMode.TileGrid.GetDrawingPosition(tileID);
                        //ADD OFFSET
                        rect.X += offsetx;
                        rect.Y += offsety;
                        // X and Y are floored and width and height ceiled so neighbouring tiles
                        // overlap by up to a pixel. Example: X 10.6, width 255.3 becomes X 10,
                        // width 256.
                        RectangleF rec = new RectangleF((float)Math.Floor(rect.X), (float)Math.Floor(rect.Y), (float)Math.Ceiling(rect.Width), (float)Math.Ceiling(rect.Height));
                        lock (bitmap)
                            graphics.DrawImage(bitmap, rec);
                    }
                }
                graphics.Restore(state);
            }
            //Draw tiles asynchroneously which enhance drawing performances as well as the stability of the drawing
            else
            {
                if (!IsCurrentDrawing(drawCycle))
                    return;
                // A view change seen here clears the cache before any lookup, so no tile from the
                // old orientation or image is drawn.
                lock (semaphore)
                {
                if (_orientation != mapMode.Orientation ||
                        (_discreteImageInfo == null && mapMode.DiscreteImageInfo != null) ||
                        (_discreteImageInfo != null && mapMode.DiscreteImageInfo == null) ||
                        (_discreteImageInfo != null && mapMode.DiscreteImageInfo != null && _discreteImageInfo.ObliqueID != mapMode.DiscreteImageInfo.ObliqueID))
                    {
                        Invalidate();
                        _orientation = mapMode.Orientation;
                        _discreteImageInfo = mapMode.DiscreteImageInfo;
                    }
                }
                    
                    // A disposed layer neither draws nor starts loads.
                    lock (_finishingLock)
                    {
                        if (_finishing){
                            return;
                        }
                    }
                    
                    // Starts as every requested tile; visible tiles are struck off in the spiral
                    // loop, so what remains are requests no longer on screen.
                    List<TileID> tilesDwnldHistory = new List<TileID>();
                    //Get the already requested tiles
                    foreach (ParallelData data in _parallelDatas)
                    {
                        if (!IsCurrentDrawing(drawCycle))
                            return;
                        lock (data)
                        {
                            tilesDwnldHistory.AddRange(data.RequestedTiles);
                        }
                    }
                    
                    // Parked tiles are sent to background loading again; they are not re-added to
                    // RequestedTiles here.
                    if (!_stopLoading)
                    {
                        foreach (ParallelData data in _parallelDatas)
                        {
                            lock (data)
                            {
                                if (data.PausedTiles.Count > 0)
                                {
                                    DownloadTiles(mapMode, data.PausedTiles);
                                    data.PausedTiles.Clear();
                                }
                            }
                        }
                    }

                    //List containing the tiles which are needed to be downloaded
                    List<TileID> tilesToDwnld = new List<TileID>();

                    //Bounds to check that tiles are visible
                    Bounds rectLayer = LayerBounds;
                    // The base LayerBounds is null, so unless a subclass supplies bounds the tiles
                    // are always drawn.
                    Bounds rectScene = mapMode.ScaledExtent;
                    
                    //Check for layerview and display
                    if (rectScene == null || rectLayer == null || (rectLayer.Intersects(rectScene)))
                    {
                        GraphicsState state = graphics.Save();
                        graphics.ScaleTransform((float)finalScale, (float)finalScale);
                        foreach (TileID tileID in mapMode.TileGrid.TileSpiralLoad)
                        {
                            ParallelData data = Data(tileID);
                            RectangleF rect = mapMode.TileGrid.GetDrawingPosition(tileID);
                            //ADD OFFSET
                            rect.X += offsetx;
                            rect.Y += offsety;
                            RectangleF rec = new RectangleF((float)Math.Floor(rect.X), (float)Math.Floor(rect.Y), (float)Math.Ceiling(rect.Width), (float)Math.Ceiling(rect.Height));
                            // Striking the tile off keeps its pending request alive in the cleanup
                            // below.
                            tilesDwnldHistory.RemoveAll(TileID => TileID.Equals(tileID));
                            Bitmap bitmap;
                            bool found;
                            lock (data)
                            {
                                found = data.LoadedTiles.TryGetValue(tileID, out bitmap);
                                if (found)
                                {
                                    // Drawing happens under the draw-cycle lock, with a recheck,
                                    // so nothing is drawn into a superseded cycle. The break
                                    // leaves the spiral loop and still reaches the Restore below.
                                    lock (DrawCycleLock())
                                    {
                                        //draw if bitmap is found
                                        if (IsCurrentDrawing(drawCycle))
                                            lock (bitmap)
                                                graphics.DrawImage(bitmap, rec);
                                        else
                                            break;
                                    }
                                }
                            }
                            //Set and log new tiles to download
                            if (!found)
                            {
                                // Only Ortho and North views are filled from a parent or child
                                // tile; rotated views wait for their own tile.
                                if (mapMode.Orientation == OrientationType.Ortho ||
                                    mapMode.Orientation == OrientationType.North)
                                {
                                    // The built bitmap is cached as a placeholder; a real tile
                                    // loaded later replaces it, and the tile is still requested
                                    // below because found stays false.
                                    Bitmap constructedMap = BuildMapFromCachedMap(tileID);
                                    if (constructedMap != null)
                                    {
                                        lock (data)
                                        {
                                            try
                                            {
                                                // Another thread may have stored the tile between
                                                // the lookup and here; the duplicate is logged and
                                                // the existing entry kept.
                                                data.LoadedTiles.Add(tileID, constructedMap);
                                            }
                                            catch (ArgumentException argumentException)
                                            {
                                                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_WARN, "Duplicate tile " + argumentException.Message);
                                            }
                                        }
                                        // As above, a superseded cycle leaves the loop, which also
                                        // skips requesting this tile.
                                        lock (DrawCycleLock())
                                        {
                                            if (IsCurrentDrawing(drawCycle))
                                                graphics.DrawImage(constructedMap, rec);
                                            else
                                                break;
                                        }
                                    }
                                }
                                //Check for the download logs to know if the tile is being downloaded
                                lock (data)
                                {
                                    // A tile already requested is not queued twice; a new one is
                                    // recorded before dispatch so concurrent paints skip it.
                                    List<TileID> tableList = data.RequestedTiles;
                                    found = !(tableList.FindIndex(TileID => TileID.Equals(tileID)) == -1);
                                    //If not put to the list of tiles to be downloaded
                                    if (!found)
                                    {
                                        data.RequestedTiles.Add(tileID);
                                        tilesToDwnld.Add(tileID);
                                    }
                                }
                            }
                        }
                        graphics.Restore(state);
                    }
                    //Cleaning requested tiles
                    foreach (TileID tileID in tilesDwnldHistory)
                    {
                        // Withdrawn requests make their background load skip the tile and drop any
                        // cached entry for it.
                        ParallelData data = Data(tileID);
                        lock (data)
                        {
                            List<TileID> tableList = data.RequestedTiles;
                            tableList.RemoveAll(TileID => TileID.Equals(tileID));
                        }
                    }
                    //if we found new tiles to download, download !
                    if (tilesToDwnld.Count > 0)
                    {
                        DownloadTiles(mapMode, tilesToDwnld);
                    }
            }
        }

        /// <summary>
        /// Fills a missing tile from cached neighbours in the quadtree: first by enlarging the
        /// matching quarter of its parent, otherwise by shrinking any cached children into its
        /// quarters. Returns null when neither is cached.
        /// </summary>
        private Bitmap BuildMapFromCachedMap(TileID tileID)
        {
            Bitmap enlargedBitmap;
            // At zoom 1 or below no parent is looked up and only the children are tried.
            if (tileID.Zoom > 1)
            {
                TileID parentTileID = tileID.GetParentQuadTreeKey();
                ParallelData data = Data(parentTileID);
                lock (data)
                {
                    if (!data.LoadedTiles.TryGetValue(parentTileID, out enlargedBitmap))
                        enlargedBitmap = null;
                }
                if (enlargedBitmap != null)
                {
                    // Child index picks the quarter: 0 top-left, 1 top-right, 2 bottom-left, 3
                    // bottom-right. Example: index 3 reads from (128.5, 128.5), 127 pixels wide,
                    // and stretches it to 256.
                    int index = tileID.WhichChild();
                    RectangleF srcRect = new RectangleF(0.5f, 0.5f, 127, 127); // J'ajoute de 256.5 à 128.5
                    RectangleF destRect = new RectangleF(0, 0, 256, 256);
                    if (index == 1 || index == 3)
                        srcRect.X = 128.5f;
                    if (index == 2 || index == 3)
                        srcRect.Y = 128.5f;
                    Bitmap calcBitmap = new Bitmap(256, 256);
                    using (Graphics g = Graphics.FromImage(calcBitmap))
                    {
                        g.DrawImage(enlargedBitmap, destRect, srcRect, GraphicsUnit.Pixel);
                    }
                    return calcBitmap;
                }
            }

            // Children that are not cached leave their 128-pixel quarter empty in the new bitmap,
            // so a partial result is still returned when at least one child is found.
            Bitmap[] smallBitmaps = new Bitmap[4];
            bool[] foundBitmap = new bool[4];
            bool bitmapsFound = false;
            for (int i = 0; i < 4; i++)
            {
                TileID childTileID = tileID.GetChild(i);
                ParallelData data = Data(childTileID);
                lock (data)
                {
                    foundBitmap[i] = data.LoadedTiles.TryGetValue(childTileID, out smallBitmaps[i]);
                    if (foundBitmap[i])
                        bitmapsFound = true;
                }
            }
            if (bitmapsFound)
            {
                Bitmap calcBitmap = new Bitmap(256, 256);
                using (Graphics g = Graphics.FromImage(calcBitmap))
                {
                    RectangleF srcRect = new RectangleF(0.5f, 0.5f, 255.5f, 255.5f); // J'enlève 1px à la largeur et la hauteur
                    for (int i = 0; i < 4; i++)
                    {
                        if (foundBitmap[i])
                        {
                            // Each child fills one 128x128 quarter by the same index rule as the
                            // parent case.
                            RectangleF destRect = new RectangleF(0, 0, 128, 128);

                            if (i == 1 || i == 3)
                                destRect.X = 128;
                            if (i == 2 || i == 3)
                                destRect.Y = 128;
                            g.DrawImage(smallBitmaps[i], destRect, srcRect, GraphicsUnit.Pixel);
                        }
                    }
                }

                return calcBitmap;
            }


            return null;
        }

        /// <summary>
        /// Each tile gets its own background task, in list order.
        /// </summary>
        private void DownloadTiles(MapMode mapMode, List<TileID> tiles)
        {
            foreach (TileID tile in tiles)
            {
                DownloadTile(mapMode, tile);
            }
        }

        // Download and display images.
        // The same instance of MapMode is used when draws tiles and download them.
        private void DownloadTile(MapMode mapMode, TileID tileID)
        {
            MapContext.NotifyNewTaskWasStarted();
            // The start notification happens before queueing; the paused, finished and failed
            // paths in the task each call NotifyTaskWasEnded to balance it.
            InvokeOnBackground(new MethodInvoker(delegate()
            {
                // Records whether _runningThreads was incremented, so the failure path decrements
                // only a count it actually added.
                bool counted = false;
                try{
                    ParallelData data = Data(tileID);
                    lock (_finishingLock)
                    {
                        if (_finishing || _stopLoading)
                        {
                            lock (data)
                            {
                                // The tile moves from requested to paused, so a later paint
                                // re-dispatches it instead of treating it as pending.
                                data.PausedTiles.Add(tileID);
                                data.RequestedTiles.RemoveAll(TileID => TileID.Equals(tileID));
                            }
                            this.MapContext.NotifyTaskWasEnded();
                            return;
                        }
                        ++_runningThreads;
                        counted = true;
                    }
                    bool needsDownload;
                    // The request may have been withdrawn while queued (cleanup or Invalidate). In
                    // that case nothing is loaded and any placeholder for the tile is dropped.
                    lock (data)
                    {
                        List<TileID> tableList = data.RequestedTiles;
                        needsDownload = !(tableList.FindIndex(TileID => TileID.Equals(tileID)) == -1);
                        if (!needsDownload)
                            data.LoadedTiles.Remove(tileID);
                    }
                    if (needsDownload)
                    {
                        // The load runs without any lock, so paints and other loads continue
                        // meanwhile.
                        Bitmap bitmap = LoadTile(mapMode, tileID);

                        if (bitmap != null)
                        {
                            // Cleaning cache (if we have changed of zoom,  we don't want load all 256x265 images from memory;
                            CleanLoadedTilesCache(mapMode);
                            // The bitmap is stored only if the tile is still requested; a
                            // withdrawal during the load discards it. Remove before Add replaces a
                            // placeholder without a duplicate-key exception.
                            lock(data)
                            {
                                List<TileID> tableList = data.RequestedTiles;
                                if (tableList.RemoveAll(TileID => TileID.Equals(tileID)) > 0)
                                {
                                    data.LoadedTiles.Remove(tileID);
                                    data.LoadedTiles.Add(tileID, bitmap);
                                }
                            }

                            // A repaint is requested for every non-null load, even one that was
                            // discarded above.
                            EmitRequestRepaint();
                        }
                    }
                    // The decrement happens under the same lock Dispose polls, so Dispose sees a
                    // consistent count.
                    lock (_finishingLock)
                    {
                        --_runningThreads;
                        counted = false;
                        if (_finishing)
                        {
                            this.MapContext.NotifyTaskWasEnded();
                            return;
                        }
                    }
                    this.MapContext.NotifyTaskWasEnded();
                }
                catch (Exception exception)
                {
                    // A failed load is logged and its tile stays in RequestedTiles, so a later
                    // paint will not request it again.
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_WARN, "Tile download failed " + exception.Message);
                    lock (_finishingLock)
                    {
                        if (counted)
                            --_runningThreads;
                        if (_finishing)
                        {
                            this.MapContext.NotifyTaskWasEnded();
                            return;
                        }
                    }
                    this.MapContext.NotifyTaskWasEnded();
                }
             }),
             "void MosaicImageryLayer::DownloadTile(TileID tileID)"
            );
            return;
        }

        /// <summary>
        /// Keeps tiles within two zoom levels of the centre tile and, once projected to the
        /// centre's zoom, within a distance of 5 tiles. Example: centre zoom 17 at (100, 200). A
        /// zoom-16 tile (52, 100) maps to (104, 200), distance squared 16, and is kept. A zoom-18
        /// tile (212, 400) maps to (106, 200), distance squared 36, and is removed.
        /// </summary>
        private void CleanLoadedTilesCache(MapMode mapMode)
        {
            TileID centerTileID = mapMode.TileGrid.CenterTile;
            List<TileID> toRemove = new List<TileID>();

            foreach (ParallelData data in _parallelDatas)
            {
                toRemove.Clear();
                lock (data)
                {
                    foreach (KeyValuePair<TileID, Bitmap> kv in data.LoadedTiles)
                    {
                        TileID tileID = kv.Key;
                        if (Math.Abs(centerTileID.Zoom - tileID.Zoom) > 2)
                            toRemove.Add(tileID);
                        else
                        {
                            int x = tileID.X;
                            int y = tileID.Y;
                            // Only one of these two loops runs: coordinates are doubled per level
                            // to reach a deeper centre zoom, or halved with integer division to
                            // reach a shallower one.
                            for (int z = tileID.Zoom; z < centerTileID.Zoom; z++)
                            {
                                x *= 2;
                                y *= 2;
                            }
                            for (int z = centerTileID.Zoom; z < tileID.Zoom; z++)
                            {
                                x /= 2;
                                y /= 2;
                            }
                            int distX = x - centerTileID.X;
                            int distY = y - centerTileID.Y;
                            int dist2 = distX * distX + distY * distY;
                            if (dist2 > 25)
                                toRemove.Add(tileID);
                        }
                    }
                    // Removal happens after the enumeration, since the SortedDictionary cannot be
                    // changed while it is enumerated.
                    foreach (TileID tileID in toRemove)
                    {
                        data.LoadedTiles.Remove(tileID);
                    }
                }
            }
        }

        /// <summary>
        /// Each bucket is locked separately, so under concurrent loads the total can mix counts
        /// taken at different moments.
        /// </summary>
        public int CurrentCacheSize
        {
            get
            {
                int size = 0;
                foreach (TileGridBasedLayer.ParallelData data in _parallelDatas)
                {
                    lock (data)
                    {
                        size += data.LoadedTiles.Count;
                    }
                }
                return size;
            }
        }


    }
}
