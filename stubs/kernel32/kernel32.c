/*
 * Stand-in for the two Windows kernel32 calls that modConfig declares:
 * GetPrivateProfileStringA and WritePrivateProfileStringA, doing real INI file
 * work with the Windows semantics. Built as libkernel32.so, which Mono loads for
 * Declare ... Lib "kernel32".
 *
 * Mono passes "Ansi" strings as UTF-8. On Windows one ANSI byte is one character, and the
 * caller cuts its buffer with the returned count; so counts returned here are characters,
 * and truncation never splits a character. For ASCII text this is the Windows behaviour.
 * Backslashes in the file path are read as slashes.
 *
 * Build: cc -shared -fPIC -O2 -o libkernel32.so kernel32.c
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>
#include <pthread.h>

typedef struct {
	char **lines;  /* lines without their line ends */
	int count;
	int crlf;      /* the file uses "\r\n" */
} ini_t;

static pthread_mutex_t ini_lock = PTHREAD_MUTEX_INITIALIZER;

/* Windows paths use backslashes; the same file here uses slashes. */
static char *unix_path(const char *path)
{
	char *p = strdup(path), *c;
	for (c = p; *c; c++)
		if (*c == '\\')
			*c = '/';
	return p;
}

static void ini_add(ini_t *ini, int at, const char *text, size_t len)
{
	ini->lines = realloc(ini->lines, sizeof(char *) * (ini->count + 1));
	memmove(ini->lines + at + 1, ini->lines + at, sizeof(char *) * (ini->count - at));
	ini->lines[at] = strndup(text, len);
	ini->count++;
}

static void ini_remove(ini_t *ini, int at)
{
	free(ini->lines[at]);
	memmove(ini->lines + at, ini->lines + at + 1, sizeof(char *) * (ini->count - at - 1));
	ini->count--;
}

/* Returns 0 when the file cannot be read (ini stays empty). */
static int ini_load(ini_t *ini, const char *path)
{
	FILE *f;
	char *data, *p, *end;
	long size;

	memset(ini, 0, sizeof(*ini));
	f = fopen(path, "rb");
	if (!f)
		return 0;
	fseek(f, 0, SEEK_END);
	size = ftell(f);
	fseek(f, 0, SEEK_SET);
	data = malloc(size + 1);
	size = (long)fread(data, 1, size, f);
	fclose(f);
	data[size] = 0;
	for (p = data; p < data + size; p = end + 1) {
		end = memchr(p, '\n', data + size - p);
		if (!end)
			end = data + size;
		if (end > p && end[-1] == '\r') {
			ini->crlf = 1;
			ini_add(ini, ini->count, p, end - 1 - p);
		} else
			ini_add(ini, ini->count, p, end - p);
	}
	free(data);
	return 1;
}

static int ini_save(ini_t *ini, const char *path)
{
	FILE *f = fopen(path, "wb");
	int i, ok;
	if (!f)
		return 0;
	for (i = 0; i < ini->count; i++)
		fprintf(f, "%s%s", ini->lines[i], ini->crlf ? "\r\n" : "\n");
	ok = !ferror(f);
	return fclose(f) == 0 && ok;
}

static void ini_free(ini_t *ini)
{
	int i;
	for (i = 0; i < ini->count; i++)
		free(ini->lines[i]);
	free(ini->lines);
}

/* Trims blanks on both sides of the text at *s of length *len. */
static void trim(const char **s, size_t *len)
{
	while (*len && isspace((unsigned char)**s)) {
		(*s)++;
		(*len)--;
	}
	while (*len && isspace((unsigned char)(*s)[*len - 1]))
		(*len)--;
}

/* A "[name]" line: gives the name. */
static int is_section(const char *line, const char **name, size_t *len)
{
	const char *s = line, *close;
	size_t n = strlen(line);
	trim(&s, &n);
	if (!n || *s != '[')
		return 0;
	s++;
	n--;
	close = memchr(s, ']', n);
	if (close)
		n = close - s;
	trim(&s, &n);
	*name = s;
	*len = n;
	return 1;
}

/* A "key=value" line (or a bare "key"): gives the key and the value (value NULL when no '='). */
static int is_key(const char *line, const char **key, size_t *klen, const char **val, size_t *vlen)
{
	const char *s = line, *eq;
	size_t n = strlen(line);
	trim(&s, &n);
	if (!n || *s == ';' || *s == '[')
		return 0;
	eq = memchr(s, '=', n);
	*key = s;
	*klen = eq ? (size_t)(eq - s) : n;
	trim(key, klen);
	*val = NULL;
	*vlen = 0;
	if (eq) {
		*val = eq + 1;
		*vlen = s + n - *val;
		trim(val, vlen);
	}
	return 1;
}

static int same(const char *a, size_t alen, const char *b)
{
	return strlen(b) == alen && strncasecmp(a, b, alen) == 0;
}

/* Index of the header line of the first section named name, or -1. */
static int find_section(ini_t *ini, const char *name)
{
	const char *s;
	size_t n;
	int i;
	for (i = 0; i < ini->count; i++)
		if (is_section(ini->lines[i], &s, &n) && same(s, n, name))
			return i;
	return -1;
}

/* Index of the line of key in the section starting at sec, or -1. */
static int find_key(ini_t *ini, int sec, const char *key)
{
	const char *k, *v;
	size_t kl, vl;
	int i;
	for (i = sec + 1; i < ini->count; i++) {
		if (is_section(ini->lines[i], &k, &kl))
			break;
		if (is_key(ini->lines[i], &k, &kl, &v, &vl) && same(k, kl, key))
			return i;
	}
	return -1;
}

/* Index just past the section's last line (its end, or the next header). */
static int section_end(ini_t *ini, int sec)
{
	const char *s;
	size_t n;
	int i;
	for (i = sec + 1; i < ini->count; i++)
		if (is_section(ini->lines[i], &s, &n))
			break;
	return i;
}

/* Characters in len bytes of UTF-8. */
static int chars(const char *s, size_t len)
{
	int n = 0;
	while (len--)
		n += (*s++ & 0xC0) != 0x80;
	return n;
}

/* len cut to at most max bytes without splitting a character. */
static size_t cut(const char *s, size_t len, size_t max)
{
	if (len <= max)
		return len;
	while (max > 0 && (s[max] & 0xC0) == 0x80)
		max--;
	return max;
}

/* Copies one string, truncated to size - 1 bytes; returns characters copied. */
static int copy_value(char *buf, int size, const char *s, size_t len)
{
	if (size <= 0)
		return 0;
	len = cut(s, len, size - 1);
	memcpy(buf, s, len);
	buf[len] = 0;
	return chars(buf, len);
}

/* Appends one name to a NUL-separated list; returns 0 once the buffer is full:
 * as on Windows, the last name is then cut and followed by two NULs. */
static int list_add(char *buf, int size, int *used, const char *s, size_t len)
{
	size_t room = size - 1 - *used;  /* left before the list's final NUL */
	if (len + 1 >= room) {
		len = cut(s, len, room - 1);
		memcpy(buf + *used, s, len);
		*used += len;  /* the count leaves out both final NULs */
		buf[*used] = 0;
		buf[*used + 1] = 0;
		return 0;
	}
	memcpy(buf + *used, s, len);
	*used += len;
	buf[(*used)++] = 0;
	buf[*used] = 0;
	return 1;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
		char *buf, unsigned int nSize, const char *file)
{
	ini_t ini;
	const char *s, *v;
	size_t n, vl;
	int size = (int)nSize, used = 0, result, i, sec;
	char *path;

	if (!buf || size <= 0)
		return 0;
	path = unix_path(file ? file : "");
	pthread_mutex_lock(&ini_lock);
	ini_load(&ini, path);
	buf[0] = 0;
	if (!section || !key) {
		/* a list of section names, or of the key names in one section */
		if (size < 2) {
			result = 0;
		} else {
			buf[1] = 0;
			sec = section ? find_section(&ini, section) : -1;
			for (i = section ? (sec < 0 ? ini.count : sec + 1) : 0; i < ini.count; i++) {
				if (section && is_section(ini.lines[i], &s, &n))
					break;
				if (section ? is_key(ini.lines[i], &s, &n, &v, &vl) : is_section(ini.lines[i], &s, &n))
					if (!list_add(buf, size, &used, s, n))
						break;
			}
			result = chars(buf, used);
		}
	} else {
		sec = find_section(&ini, section);
		i = sec < 0 ? -1 : find_key(&ini, sec, key);
		if (i >= 0) {
			is_key(ini.lines[i], &s, &n, &v, &vl);
			if (v && vl >= 2 && (v[0] == '"' || v[0] == '\'') && v[vl - 1] == v[0]) {
				v++;
				vl -= 2;
			}
			result = copy_value(buf, size, v ? v : "", vl);
		} else {
			/* the default loses its trailing blanks, as on Windows */
			n = def ? strlen(def) : 0;
			while (n && def[n - 1] == ' ')
				n--;
			result = copy_value(buf, size, def ? def : "", n);
		}
	}
	ini_free(&ini);
	pthread_mutex_unlock(&ini_lock);
	free(path);
	return result;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value,
		const char *file)
{
	ini_t ini;
	char *path, *line;
	const char *k, *v;
	size_t kl, vl;
	int sec, i, end, ok = 1, changed = 0;

	if (!section || !file)
		return 0;
	path = unix_path(file);
	pthread_mutex_lock(&ini_lock);
	ini_load(&ini, path);
	sec = find_section(&ini, section);
	if (!key) {
		/* remove the section with all its lines */
		if (sec >= 0)
			for (end = section_end(&ini, sec), changed = 1; end > sec; end--)
				ini_remove(&ini, sec);
	} else if (!value) {
		/* remove the key */
		i = sec < 0 ? -1 : find_key(&ini, sec, key);
		if (i >= 0) {
			ini_remove(&ini, i);
			changed = 1;
		}
	} else {
		changed = 1;
		line = malloc(strlen(section) + strlen(key) + strlen(value) + 3);
		if (sec < 0) {
			if (ini.count && ini.lines[ini.count - 1][0])
				ini_add(&ini, ini.count, "", 0);
			sprintf(line, "[%s]", section);
			ini_add(&ini, ini.count, line, strlen(line));
			sec = ini.count - 1;
		}
		sprintf(line, "%s=%s", key, value);
		i = find_key(&ini, sec, key);
		if (i >= 0) {
			/* the key keeps its name as written in the file */
			is_key(ini.lines[i], &k, &kl, &v, &vl);
			sprintf(line, "%.*s=%s", (int)kl, k, value);
			free(ini.lines[i]);
			ini.lines[i] = strdup(line);
		} else {
			/* after the section's last non-blank line */
			for (end = section_end(&ini, sec); end > sec + 1 && !ini.lines[end - 1][0]; end--)
				;
			ini_add(&ini, end, line, strlen(line));
		}
		free(line);
	}
	if (changed)
		ok = ini_save(&ini, path);
	ini_free(&ini);
	pthread_mutex_unlock(&ini_lock);
	free(path);
	return ok;
}
