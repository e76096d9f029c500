/* Plain stand-in for the native XML and encoding engine cxpar.dll (stubs/): the engine is not
   rebuilt. Every entry that XmlDocument and XmlEncoder declare is here with their signature:
   CreateXml hands out handles and DestroyXml frees them, entries that return a length return 0,
   index look-ups find nothing (-1), and the rest do nothing. */
#include <stdlib.h>

static int next_handle;

int CreateXml(void) { return ++next_handle; }
void DestroyXml(int h) { (void)h; }
void SetXml(int h, const char *n, const char *b) { }
void SetChildrenXml(int h, const char *n, const char *b) { }
int PrepareXml(int h, const char *n) { return 0; }
int PrepareChildrenXml(int h, const char *n) { return 0; }
int TransformXml(int h, const char *n, const char *s) { return 0; }
int GetXml(int h, char *b, int l) { return 0; }
void SortNode(int h, const char *n, int s) { }
void SortNode2(int h, const char *n, const char *p) { }
int GetNodeCount(int h, const char *n, const char *f) { return 0; }
int NewNode(int h, const char *n, const char *s) { return 0; }
void SetNodeName(int h, const char *n, const char *b) { }
int GetNodeName(int h, const char *n, char *b, int l) { return 0; }
void SetNodeValue(int h, const char *n, const char *b) { }
int GetNodeValue(int h, const char *n, char *b, int l) { return 0; }
void DeleteNode(int h, const char *n, const char *s) { }
int GetNodeIndex(int h, const char *n, const char *s) { return -1; }
int GetNodePropertyCount(int h, const char *n) { return 0; }
void SetNodePropertyName(int h, const char *n, int p, const char *b) { }
int GetNodePropertyName(int h, const char *n, int p, char *b, int l) { return 0; }
void SetNodePropertyValue(int h, const char *n, const char *p, const char *b) { }
int GetNodePropertyValue(int h, const char *n, const char *p, char *b, int l) { return 0; }
void DeleteProperty(int h, const char *n, const char *p) { }
int GetPropertyIndex(int h, const char *n, const char *p) { return -1; }
unsigned char LoadFromFile(int h, const char *n, const char *f) { return 0; }
unsigned char SaveToFile(int h, const char *n, const char *f) { return 0; }

void Prepare(void) { }
void CloseStreams(void) { }
int Encode(int m) { return 0; }
int Decode(int m) { return 0; }
int Transform(void *s) { return 0; }
int CopyTextToBinary(void) { return 0; }
int CopyBinaryToText(void) { return 0; }
void AppendChunck(void *c, int l) { }
void AppendChunckByte(unsigned char c) { }
int ReadChunck(int p, int l, void *c) { return 0; }
int SaveBinaryToFile(void *f) { return 0; }
int LoadBinaryFromFile(void *f) { return 0; }
void AppendTextChunck(void *c, int l) { }
int ReadTextChunck(int p, int l, void *t) { return 0; }
int SaveTextToFile(void *f) { return 0; }
int LoadTextFromFile(void *f) { return 0; }
