/* Stand-in for Windows' kernel32 on Linux: a native library that Mono loads for the
 * DllImport("kernel32") of CharmCommonMethod's INIOperation. It holds only the two
 * profile-string calls made there, with their Windows meaning; strings are ANSI, which
 * Mono passes as UTF-8. The INI parsing is handed on to GLib's GKeyFile. */
#include <string.h>
#include <glib.h>

/* Loads the INI file; a missing file gives an empty one. FALSE if it exists but can't be read. */
static gboolean load(GKeyFile *kf, const char *file)
{
    return g_key_file_load_from_file(kf, file, G_KEY_FILE_KEEP_COMMENTS, NULL)
        || !g_file_test(file, G_FILE_TEST_EXISTS);
}

/* Sets key=value in [section], creating the file, section and key as needed;
 * a NULL value removes the key, a NULL key the whole section. Nonzero on success. */
long WritePrivateProfileString(const char *section, const char *key, const char *value, const char *file)
{
    GKeyFile *kf = g_key_file_new();
    gboolean ok = section != NULL && file != NULL && load(kf, file);
    if (ok) {
        if (key == NULL)
            g_key_file_remove_group(kf, section, NULL);
        else if (value == NULL)
            g_key_file_remove_key(kf, section, key, NULL);
        else
            g_key_file_set_value(kf, section, key, value);
        ok = g_key_file_save_to_file(kf, file, NULL);
    }
    g_key_file_free(kf);
    return ok;
}

/* Copies the value of key in [section], or def where the file, section or key is missing,
 * into buffer, cut to size - 1 bytes on a character boundary; returns its length. */
int GetPrivateProfileString(const char *section, const char *key, const char *def, char *buffer, int size, const char *file)
{
    GKeyFile *kf = g_key_file_new();
    gchar *value = NULL;
    const char *text;
    int n = 0;
    if (section != NULL && key != NULL && file != NULL && g_key_file_load_from_file(kf, file, G_KEY_FILE_NONE, NULL))
        value = g_key_file_get_value(kf, section, key, NULL);
    text = value != NULL ? value : (def != NULL ? def : "");
    if (size > 0) {
        n = (int)strlen(text);
        if (n > size - 1) {
            n = size - 1;
            while (n > 0 && ((unsigned char)text[n] & 0xC0) == 0x80)
                n--;
        }
        memcpy(buffer, text, n);
        buffer[n] = '\0';
    }
    g_free(value);
    g_key_file_free(kf);
    return n;
}
