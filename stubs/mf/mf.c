/* Stand-in for Windows Media Foundation (mfplat.dll, mfreadwrite.dll): the calls that
 * ConvertToWavAsync makes, as native COM objects for Mono; ffmpeg does the decoding. */
#include <iconv.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>
#include <sys/wait.h>

typedef int32_t HRESULT;
typedef struct { uint32_t d1; uint16_t d2, d3; uint8_t d4[8]; } GUID;

#define E_NOTIMPL 0x80004001
#define E_NOINTERFACE 0x80004002
#define ERROR_FILE_NOT_FOUND 0x80070002
#define MF_E_INVALIDMEDIATYPE 0xC00D36B4
#define MF_E_UNSUPPORTED_BYTESTREAM_TYPE 0xC00D36C4
#define MF_E_ATTRIBUTENOTFOUND 0xC00D36E6
#define MF_SOURCE_READERF_ENDOFSTREAM 2
#define SAMPLE_BYTES 4096

#define IID_IUnknown "00000000-0000-0000-c000-000000000046"
#define IID_IMFSourceReader "70ae66f2-c809-4e4f-8915-bdcb406b7993"
#define IID_IMFMediaType "44ae0fa8-ea31-4109-8d2e-4cae4997c555"
#define IID_IMFSample "c40a00f2-b93a-4d80-ae8c-5a1c634f58e4"
#define IID_IMFMediaBuffer "045fa593-8799-42b8-bc8d-8968c6453507"
#define MF_MT_MAJOR_TYPE "48eba18e-f8c9-4687-bf11-0a74c9f96a8f"
#define MF_MT_SUBTYPE "f7e34c9a-42e8-4714-b74b-cb29d72c35e5"
#define MFMediaType_Audio "73647561-0000-0010-8000-00aa00389b71"
#define MFAudioFormat_PCM "00000001-0000-0010-8000-00aa00389b71"
#define MF_MT_AUDIO_NUM_CHANNELS "37e48bf5-645e-4c5b-89de-ada9e29b696a"
#define MF_MT_AUDIO_SAMPLES_PER_SECOND "5faeeae7-0290-4c31-9e8a-c534f68d9dba"
#define MF_MT_AUDIO_BITS_PER_SAMPLE "f2deb57f-40fa-4764-aa33-ed4f2d1ff669"
#define MF_MT_AUDIO_BLOCK_ALIGNMENT "322de230-9eeb-43bd-ab7a-ff412251541d"
#define MF_MT_AUDIO_AVG_BYTES_PER_SECOND "1aab75c8-cfef-451c-ab95-ac034b8e1731"

static GUID guid(const char *text)
{
	GUID g;
	uint8_t *b = g.d4;
	sscanf(text, "%8x-%4hx-%4hx-%2hhx%2hhx-%2hhx%2hhx%2hhx%2hhx%2hhx%2hhx", &g.d1, &g.d2, &g.d3,
	       b, b + 1, b + 2, b + 3, b + 4, b + 5, b + 6, b + 7);
	return g;
}

static int is(const GUID *g, const char *text)
{
	GUID t = guid(text);
	return !memcmp(g, &t, sizeof t);
}

/* A COM object: its vtable, then the count that Release frees it at. */
typedef struct {
	void **vtbl;
	long refs;
	const char *iid;
	FILE *pipe; /* a Source Reader's decoder, until its end */
} Object;

static HRESULT QueryInterface(Object *self, const GUID *iid, void **out)
{
	*out = is(iid, self->iid) || is(iid, IID_IUnknown) ? self : NULL;
	if (!*out)
		return E_NOINTERFACE;
	self->refs++;
	return 0;
}

static unsigned long AddRef(Object *self) { return ++self->refs; }

static unsigned long Release(Object *self)
{
	if (--self->refs)
		return self->refs;
	if (self->pipe)
		pclose(self->pipe);
	free(self);
	return 0;
}

static HRESULT NotImplemented(void) { return E_NOTIMPL; }

static void *create(size_t size, void **vtbl, const char *iid)
{
	Object *o = calloc(1, size);
	*o = (Object){vtbl, 1, iid};
	return o;
}

/* IMFMediaType: GUID keys, each with a GUID or a UINT32 (in d1). */
typedef struct {
	Object base;
	int count;
	struct { GUID key, value; } items[16];
} MediaType;

static GUID *find(MediaType *t, GUID key, int add)
{
	for (int i = 0; i < t->count; i++)
		if (!memcmp(&t->items[i].key, &key, sizeof key))
			return &t->items[i].value;
	if (!add)
		return NULL;
	t->items[t->count].key = key;
	return &t->items[t->count++].value;
}

static HRESULT GetUINT32(MediaType *t, const GUID *key, uint32_t *value)
{
	GUID *v = find(t, *key, 0);
	if (!v)
		return MF_E_ATTRIBUTENOTFOUND;
	*value = v->d1;
	return 0;
}

static HRESULT SetUINT32(MediaType *t, const GUID *key, uint32_t value)
{
	*find(t, *key, 1) = (GUID){value};
	return 0;
}

static HRESULT SetGUID(MediaType *t, const GUID *key, const GUID *value)
{
	*find(t, *key, 1) = *value;
	return 0;
}

static GUID *at(MediaType *t, const char *key) { return find(t, guid(key), 1); }

/* IUnknown, then IMFAttributes up to SetGUID. */
static void *media_type_vtbl[25] = {QueryInterface, AddRef, Release, [3 ... 23] = NotImplemented,
				    [7] = GetUINT32, [21] = SetUINT32, [24] = SetGUID};

HRESULT MFCreateMediaType(MediaType **out)
{
	*out = create(sizeof(MediaType), media_type_vtbl, IID_IMFMediaType);
	return 0;
}

HRESULT MFStartup(uint32_t version, uint32_t flags) { return 0; }

HRESULT MFShutdown(void) { return 0; }

#pragma pack(push, 1)
typedef struct {
	uint16_t wFormatTag, nChannels;
	uint32_t nSamplesPerSec, nAvgBytesPerSec;
	uint16_t nBlockAlign, wBitsPerSample, cbSize;
} WAVEFORMATEX;
#pragma pack(pop)

/* malloc, since Mono's Marshal.FreeCoTaskMem frees with free. */
HRESULT MFCreateWaveFormatExFromMFMediaType(MediaType *t, WAVEFORMATEX **format, uint32_t *size, uint32_t flags)
{
	*format = malloc(sizeof(WAVEFORMATEX));
	**format = (WAVEFORMATEX){1, at(t, MF_MT_AUDIO_NUM_CHANNELS)->d1, at(t, MF_MT_AUDIO_SAMPLES_PER_SECOND)->d1,
				  at(t, MF_MT_AUDIO_AVG_BYTES_PER_SECOND)->d1, at(t, MF_MT_AUDIO_BLOCK_ALIGNMENT)->d1,
				  at(t, MF_MT_AUDIO_BITS_PER_SAMPLE)->d1, 0};
	*size = sizeof(WAVEFORMATEX);
	return 0;
}

/* An IMFSample, or the IMFMediaBuffer of its bytes. */
typedef struct {
	Object base;
	uint32_t length;
	uint8_t data[SAMPLE_BYTES];
} Chunk;

static HRESULT Lock(Chunk *b, uint8_t **data, uint32_t *max_length, uint32_t *length)
{
	*data = b->data;
	*max_length = SAMPLE_BYTES;
	*length = b->length;
	return 0;
}

static HRESULT Unlock(Chunk *b) { return 0; }

static void *media_buffer_vtbl[5] = {QueryInterface, AddRef, Release, Lock, Unlock};

static HRESULT ConvertToContiguousBuffer(Chunk *s, Chunk **buffer)
{
	*buffer = malloc(sizeof(Chunk));
	**buffer = *s;
	(*buffer)->base = (Object){media_buffer_vtbl, 1, IID_IMFMediaBuffer};
	return 0;
}

/* IUnknown, IMFAttributes' 30 slots, then IMFSample's own up to ConvertToContiguousBuffer. */
static void *sample_vtbl[42] = {QueryInterface, AddRef, Release, [3 ... 40] = NotImplemented, ConvertToContiguousBuffer};

/* IMFSourceReader: ffmpeg decodes the file, started at the first ReadSample. */
typedef struct {
	Object base;
	MediaType type;
	char path[];
} SourceReader;

static HRESULT SetStreamSelection(SourceReader *r, uint32_t stream, int selected) { return 0; }

static HRESULT SetCurrentMediaType(SourceReader *r, uint32_t stream, uint32_t *reserved, MediaType *t)
{
	if (!is(at(t, MF_MT_MAJOR_TYPE), MFMediaType_Audio) || !is(at(t, MF_MT_SUBTYPE), MFAudioFormat_PCM) ||
	    at(t, MF_MT_AUDIO_BITS_PER_SAMPLE)->d1 != 16)
		return MF_E_INVALIDMEDIATYPE;
	r->type = *t;
	return 0;
}

static HRESULT GetCurrentMediaType(SourceReader *r, uint32_t stream, MediaType **out)
{
	*out = malloc(sizeof(MediaType));
	**out = r->type;
	(*out)->base.refs = 1;
	uint32_t block = at(*out, MF_MT_AUDIO_NUM_CHANNELS)->d1 * 2;
	at(*out, MF_MT_AUDIO_BLOCK_ALIGNMENT)->d1 = block;
	at(*out, MF_MT_AUDIO_AVG_BYTES_PER_SECOND)->d1 = at(*out, MF_MT_AUDIO_SAMPLES_PER_SECOND)->d1 * block;
	return 0;
}

static HRESULT ReadSample(SourceReader *r, uint32_t stream, uint32_t control, uint32_t *actual,
			  uint32_t *flags, int64_t *timestamp, Chunk **sample)
{
	if (!r->base.pipe) {
		/* The path goes to the shell in single quotes, a quote in it as '\''. */
		char *command = malloc(4 * strlen(r->path) + 99), *p = stpcpy(command, "ffmpeg -nostdin -v error -i '");
		for (char *c = r->path; *c; c++)
			p = *c == '\'' ? stpcpy(p, "'\\''") : (*p = *c, p + 1);
		sprintf(p, "' -f s16le -ac %u -ar %u -", at(&r->type, MF_MT_AUDIO_NUM_CHANNELS)->d1,
		at(&r->type, MF_MT_AUDIO_SAMPLES_PER_SECOND)->d1);
		r->base.pipe = popen(command, "r");
		free(command);
	}
	Chunk *s = create(sizeof(Chunk), sample_vtbl, IID_IMFSample);
	s->length = fread(s->data, 1, SAMPLE_BYTES, r->base.pipe);
	*flags = 0;
	*sample = s;
	if (s->length)
		return 0;
	Release(&s->base);
	*sample = NULL;
	int status = pclose(r->base.pipe);
	r->base.pipe = NULL;
	if (!WIFEXITED(status) || WEXITSTATUS(status))
		return MF_E_UNSUPPORTED_BYTESTREAM_TYPE;
	*flags = MF_SOURCE_READERF_ENDOFSTREAM;
	return 0;
}

static void *source_reader_vtbl[10] = {QueryInterface, AddRef, Release, NotImplemented, SetStreamSelection,
				       NotImplemented, GetCurrentMediaType, SetCurrentMediaType, NotImplemented, ReadSample};

/* The URL, in UTF-16, is a path, a file:/// URL, or an ms-appx:/// URL into the app package's
 * folder: the current directory. */
HRESULT MFCreateSourceReaderFromURL(const uint16_t *url, void *attributes, SourceReader **out)
{
	size_t n = 0;
	while (url[n])
		n++;
	SourceReader *r = create(sizeof(SourceReader) + 3 * n + 1, source_reader_vtbl, IID_IMFSourceReader);
	char *in = (char *)url, *path = r->path, *p = path;
	iconv_t utf8 = iconv_open("UTF-8", "UTF-16LE");
	iconv(utf8, &in, &(size_t){2 * n}, &p, &(size_t){3 * n});
	iconv_close(utf8);
	size_t skip = !strncmp(path, "file:///", 8) ? 7 : !strncmp(path, "ms-appx:///", 11) ? 11 : 0;
	memmove(path, path + skip, strlen(path + skip) + 1);
	if (access(path, R_OK)) {
		free(r);
		return ERROR_FILE_NOT_FOUND;
	}
	*out = r;
	return 0;
}
