/* Stand-in for the host program's native FddUtils.dll (connection-string decryption). It holds no decoder of the
   host's strings: it reports every string as one it cannot decrypt (-1), as the real DLL does for a string it can't read. */
int FDD_GetDecryptedConString(const char *user, const char *password, const char *encrypted, char *decrypted, int size)
{
    if (decrypted && size > 0)
        decrypted[0] = 0;
    return -1;
}
