// Stands in for Visio's event objects (Visio is not to be had here): EventList.AddAdvise hands
// events to an IVisEventProc sink, synchronously, when the stand-in's own operations happen.

using System.Collections.Generic;

namespace Microsoft.Office.Interop.Visio
{
    /// <summary>The sink interface AddAdvise calls back.</summary>
    public interface IVisEventProc
    {
        object VisEventProc(short nEventCode, object pSourceObj, int nEventID, int nEventSeqNum,
                            object pSubjectObj, object vMoreInfo);
    }

    /// <summary>
    /// The events advised on one source object (the Application or a Document). The source is what
    /// the sink receives as pSourceObj.
    /// </summary>
    public sealed class EventList
    {
        private readonly object source;
        private readonly List<Event> events = new List<Event>();
        private int lastID;

        internal EventList(object source)
        {
            this.source = source;
        }

        /// <summary>Adds an advise for one event code; the returned Event's Delete removes it.</summary>
        public Event AddAdvise(short EventCode, IVisEventProc SinkIUnkOrIDisp, string IIDSink, string TargetArgs)
        {
            if (SinkIUnkOrIDisp == null)
            {
                throw new System.ArgumentNullException("SinkIUnkOrIDisp");
            }
            lastID++;
            var advise = new Event(this, EventCode, lastID, SinkIUnkOrIDisp);
            events.Add(advise);
            return advise;
        }

        internal void Remove(Event advise)
        {
            events.Remove(advise);
        }

        /// <summary>Calls every sink advised for code, in the order the advises were added.</summary>
        internal void Fire(short code, int sequenceNumber, object subject, object moreInfo)
        {
            foreach (Event advise in events.ToArray())
            {
                if (advise.EventCode == code && events.Contains(advise))
                {
                    advise.Sink.VisEventProc(code, source, advise.ID, sequenceNumber, subject, moreInfo);
                }
            }
        }
    }

    /// <summary>One advise made with EventList.AddAdvise.</summary>
    public sealed class Event
    {
        private readonly EventList list;

        internal Event(EventList list, short eventCode, int id, IVisEventProc sink)
        {
            this.list = list;
            EventCode = eventCode;
            ID = id;
            Sink = sink;
        }

        internal short EventCode { get; private set; }

        internal int ID { get; private set; }

        internal IVisEventProc Sink { get; private set; }

        /// <summary>Removes the advise; its sink gets no further events.</summary>
        public void Delete()
        {
            list.Remove(this);
        }
    }

    /// <summary>Event codes the stand-in raises, as the Short values Visio passes.</summary>
    internal static class EventCodes
    {
        internal const short WindowAdded = (short)(VisEventCodes.visEvtAdd | VisEventCodes.visEvtWindow);
        internal const short Marker = (short)(VisEventCodes.visEvtApp | VisEventCodes.visEvtMarker);
        internal const short ShapeAdded = (short)(VisEventCodes.visEvtAdd | VisEventCodes.visEvtShape);
        internal const short BeforeShapeDelete = (short)(VisEventCodes.visEvtDel | VisEventCodes.visEvtShape);
        internal const short PageAdded = (short)(VisEventCodes.visEvtAdd | VisEventCodes.visEvtPage);
        internal const short BeforeDocumentClose = (short)(VisEventCodes.visEvtDel | VisEventCodes.visEvtDoc);
        internal const short BeforeDocumentSave = (short)VisEventCodes.visEvtCodeBefDocSave;
        internal const short BeforeDocumentSaveAs = (short)VisEventCodes.visEvtCodeBefDocSaveAs;
        internal const short DocumentSaved = (short)VisEventCodes.visEvtCodeDocSave;
        internal const short DocumentSavedAs = (short)VisEventCodes.visEvtCodeDocSaveAs;
    }
}
