internal enum ExecutionPhase : byte
{
    Initial = 0x0,
    Running = 0x1,
    Waiting = 0x2,
    Finished = 0x3,
}
