/// <summary>
/// Constructors of the retrievers that SetupQmapLogging adds to the grabber. inverted is the
/// item's bit of the measurement's data mask: a set bit leaves the item out of the data file
/// (the retriever is not operational, so its column stays blank).
/// </summary>
partial class QDCanFloatValRetriever
{
    public QDCanFloatValRetriever(int node, int index, int subindex, bool inverted)
    {
        pQdCan = QdCan.Instance();
        mNode = node;
        mIndex = index;
        mSubindex = subindex;
        Operational = !inverted;
    }
}

partial class QDCanLongValRetriever
{
    public QDCanLongValRetriever(int node, int index, int subindex, int type, bool inverted)
    {
        pQdCan = QdCan.Instance();
        mNode = node;
        mIndex = index;
        mSubindex = subindex;
        mType = type;
        Operational = !inverted;
    }
}

internal partial class UnindexedDoubleRetriever
{
    public UnindexedDoubleRetriever(bool inverted, DelegateGetUnindexedDouble getter)
    {
        Operational = !inverted;
        getMethod = getter;
    }
}
