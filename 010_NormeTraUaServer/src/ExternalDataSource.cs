using System;
using System.Collections.Generic;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>
    /// Handles a monitored item attached to an external data source.
    /// </summary>
    public class ExternalDataSourceMonitoredItem
    {
        /// <summary>
        /// This is a plain record of one subscription's request, kept so that changes can be
        /// filtered and delivered per item.
        /// </summary>
        public MonitoredItemHandle ItemHandle;
        public string IndexRange;
        public QualifiedName DataEncoding;
        public double SamplingInterval;
        public MonitoringMode MonitoringMode;
        public DataChangeEventHandler Callback;
    }

    /// <summary>
    /// A class that maintains the access to an external data source.
    /// </summary>
    public class ExternalDataSource
    {
        /// <summary>
        /// The last value read from the underlying data source.
        /// </summary>
        public DataValue CachedValue { get; set; }

        /// <summary>
        /// The items monitoring the data source.
        /// </summary>
        public ExternalDataSourceMonitoredItem[] MonitoredItems { get; set; }

        /// <summary>
        /// Starts monitoring the data source.
        /// </summary>
        /// <param name="itemHandle">The new monitored item.</param>
        /// <param name="indexRange">The range of indexes in the array being subscribed.</param>
        /// <param name="dataEncoding">The preferred encoding for the value.</param>
        /// <param name="samplingInterval">The requested sampling interval.</param>
        /// <param name="monitoringMode">The new monitoring mode.</param>
        /// <param name="callback">The callback to invoke when a value changes.</param>
        /// <returns>The sampling interval to use at the underlying data source.</returns>
        public virtual double StartMonitoring(
            MonitoredItemHandle itemHandle,
            string indexRange,
            QualifiedName dataEncoding,
            double samplingInterval,
            MonitoringMode monitoringMode,
            DataChangeEventHandler callback)
        {
            // Copy every request parameter, because each later change is shaped by this item's own
            // index range and encoding.
            var item = new ExternalDataSourceMonitoredItem() {
                ItemHandle = itemHandle,
                IndexRange = indexRange,
                DataEncoding = dataEncoding,
                SamplingInterval = samplingInterval,
                MonitoringMode = monitoringMode,
                Callback = callback };

            ExternalDataSourceMonitoredItem[] items = null;

            // The array is replaced rather than changed in place, so code holding the old array
            // reference still iterates a consistent snapshot.
            if (MonitoredItems == null)
            {
                items = new ExternalDataSourceMonitoredItem[1];
            }
            else
            {
                items = new ExternalDataSourceMonitoredItem[MonitoredItems.Length + 1];
                MonitoredItems.CopyTo(items, 0);
            }

            // The new item always goes last; earlier items keep their order.
            items[items.Length - 1] = item;
            MonitoredItems = items;

            return GetMinSamplingInterval();
        }

        /// <summary>
        /// Changes the monitoring for the data source.
        /// </summary>
        /// <param name="monitoredItemId">The monitored item id.</param>
        /// <param name="samplingInterval">The requested sampling interval.</param>
        /// <returns>The sampling interval to use at the underlying data source.</returns>
        public virtual double ModifyMonitoring(uint monitoredItemId, double samplingInterval)
        {
            // Only the first item with a matching id is changed; an unknown id leaves everything
            // as it was but still returns the current minimum.
            if (MonitoredItems != null)
            {
                for (int ii = 0; ii < MonitoredItems.Length; ii++)
                {
                    if (MonitoredItems[ii].ItemHandle.MonitoredItemId == monitoredItemId)
                    {
                        MonitoredItems[ii].SamplingInterval = samplingInterval;
                        break;
                    }
                }
            }

            return GetMinSamplingInterval();
        }

        /// <summary>
        /// Changes the monitoring mode for the data source.
        /// </summary>
        /// <param name="monitoredItemId">The monitored item id.</param>
        /// <param name="monitoringMode">The new monitoring mode.</param>
        /// <returns>The sampling interval to use at the underlying data source.</returns>
        public virtual double SetMonitoringMode(uint monitoredItemId, MonitoringMode monitoringMode)
        {
            // Only the first item with a matching id is changed; an unknown id has no effect.
            if (MonitoredItems != null)
            {
                for (int ii = 0; ii < MonitoredItems.Length; ii++)
                {
                    if (MonitoredItems[ii].ItemHandle.MonitoredItemId == monitoredItemId)
                    {
                        MonitoredItems[ii].MonitoringMode = monitoringMode;
                        break;
                    }
                }
            }

            return GetMinSamplingInterval();
        }

        /// <summary>
        /// Stops monitoring the data source.
        /// </summary>
        /// <param name="monitoredItemId">The monitored item id.</param>
        /// <returns>The sampling interval to use at the underlying data source.</returns>
        public virtual double StopMonitoring(uint monitoredItemId)
        {
            if (MonitoredItems != null)
            {
                // A new array is built without the matching item, so readers holding the old array
                // are not affected.
                for (int ii = 0; ii < MonitoredItems.Length; ii++)
                {
                    if (MonitoredItems[ii].ItemHandle.MonitoredItemId == monitoredItemId)
                    {
                        ExternalDataSourceMonitoredItem[] items = null;

                        // When the last remaining item is removed, MonitoredItems becomes null
                        // rather than an empty array.
                        if (MonitoredItems.Length > 1)
                        {
                            items = new ExternalDataSourceMonitoredItem[MonitoredItems.Length-1];

                            if (ii > 0)
                            {
                                // Items before the removed one keep their positions.
                                Array.Copy(MonitoredItems, 0, items, 0, ii);
                            }
                        
                            if (ii < MonitoredItems.Length - 1)
                            {
                                // Items after the removed one move down one place. Example: with 4
                                // items and ii = 1, the source indexes 2 to 3 go to 1 to 2, and 4
                                // - 1 - 1 = 2 items are copied.
                                Array.Copy(MonitoredItems, ii + 1, items, ii, items.Length - ii);
                            }
                        }

                        MonitoredItems = items;
                        break;
                    }
                }
            }

            return GetMinSamplingInterval();
        }

        /// <summary>
        /// Returns the minimum sampling interval for all items monitoring the data source.
        /// </summary>
        /// <returns>The minimum sampling interval for all items monitoring the data source.</returns>
        public double GetMinSamplingInterval()
        {
            // -1 means no enabled item is monitoring. Disabled items are ignored, so for intervals
            // 500, 100 (disabled) and 250, the result is 250.
            double interval = -1;

            if (MonitoredItems != null)
            {
                for (int ii = 0; ii < MonitoredItems.Length; ii++)
                {
                    if (MonitoredItems[ii].MonitoringMode != MonitoringMode.Disabled)
                    {
                        // The first enabled item seeds the minimum, so that the -1 sentinel never
                        // takes part in Math.Min.
                        if (interval == -1)
                        {
                            interval = MonitoredItems[ii].SamplingInterval;
                        }
                        else
                        {
                            interval = Math.Min(MonitoredItems[ii].SamplingInterval, interval);
                        }
                    }
                }
            }

            return interval;
        }
    }
}
