namespace drasario
{
    // attachstate values: Attach sets 1, Detach 0
    public enum LPRAttachState
    {
        Attached = 1
    }
}
