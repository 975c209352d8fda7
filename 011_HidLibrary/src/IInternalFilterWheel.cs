/// <summary>
/// Getter and setter pairs for filter names, slot, direction and per-filter offsets.
/// </summary>
internal interface IInternalFilterWheel
{
    string[] getName();
    void setName(string[] name);
    int getSlot();
    void setSlot(int slot);
    bool getDir();
    void setDir(bool dir);
    int[] getOffset();
    void setOffset(int[] offset);
}
