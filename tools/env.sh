# Environment for running the program here: the internet check goes to the local responder,
# and paths with backslashes work.
export http_proxy=http://127.0.0.1:8080 MONO_IOMAP=all
