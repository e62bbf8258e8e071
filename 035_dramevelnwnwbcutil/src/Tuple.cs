namespace dramevel.nw.nwbc.util
{
    /// <summary>A pair of values (the speed bar tags its search entries with service and query).</summary>
    public class Tuple<T1, T2>
    {
        public T1 first;
        public T2 second;

        public Tuple(T1 first, T2 second)
        {
            this.first = first;
            this.second = second;
        }
    }
}
