dir=files
