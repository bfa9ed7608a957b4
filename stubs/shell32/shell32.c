/* Stand-in for the Windows shell library shell32.dll, of which the engine calls only
 * SHChangeNotify: it tells Explorer that a file's overlay icon changed. There is no Explorer
 * on this machine to tell, so the call does nothing. */
void SHChangeNotify(int eventId, unsigned int flags, const void *item1, const void *item2)
{
}
